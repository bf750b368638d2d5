' Hosts the document-management dialogs for an outside caller: opening a file, saving a local file
' to a server list, reading string resources and resolving UNC paths. Before any dialog appears,
' the entry points that show one enable Windows Forms interop and visual styles. They also ensure
' the application's synchronization context and record the calling thread as the application
' thread. Saving flows from SaveFile to GetSaveInformation, which shows the save dialog and may
' move the file to a new name, and then to UploadFileAsync, which sends it to the chosen list. A
' shared settings object is rebuilt on demand before the save dialog is shown.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms.Integration
Imports DMFUtilities
Imports LorneLor
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Interop
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Windows
Public Class ComHelper
    ''' <summary>
    ''' Built lazily by EnsureSettings and reset to Nothing when its brand name turns out blank, so
    ''' a later call tries again.
    ''' </summary>
    Private Shared s_settings As RallaVikSettings

#Region "Constructor "
#End Region

#Region "public methods "
    ''' <summary>
    ''' Splits on commas without trimming or dropping entries, so "a, ,b" gives "a", " " and "b";
    ''' null or whitespace-only input yields an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetCommaSeparatedValues(value As String) As List(Of String)
        If Not String.IsNullOrWhiteSpace(value) Then
            Return value.Split(","c).ToList()
        End If
        Return New List(Of String)()
    End Function

    Public Shared Function ShowOpenDialog(types As List(Of String), description As String) As String
        Dim selectedItemUrl As String
        Try
            ' Interop, visual styles and the synchronization context are set up before the dialog
            ' is created, in the same order SaveFile uses.
            System.Windows.Forms.Integration.WindowsFormsHost.EnableWindowsFormsInterop()
            System.Windows.Forms.Application.EnableVisualStyles()

            DMFApplication.Current.EnsureSynchronizationContext()

            ' Show the open dialog and return the selected item
            ThreadingHelper.ApplicationThread = Thread.CurrentThread
            Dim sfd As DMFOpenFileDialog = New DMFOpenFileDialog(types, description)
            sfd.ShowDialog()
            selectedItemUrl = UrlUtility.CreateEncodedAbsoluteUri(sfd.FilePath)
        Catch ex As Exception
            ' Errors are logged and swallowed, so callers get an empty string instead of an
            ' exception.
            Trace.WriteError(ex)
            selectedItemUrl = String.Empty
        End Try
        Return selectedItemUrl
    End Function

    Public Shared Function GetResource(key As String) As String
        ' Ensures the synchronization context on every call before reading the string resource for
        ' key.
        DMFApplication.Current.EnsureSynchronizationContext()
        Return DMFApplication.Current.GetStringResource(key)
    End Function

    Public Shared Sub EnsureApplication()
        DMFApplication.Initialise()
        Utilities.ExtensibilityUtility.DiscoverExtensionsAsync()
    End Sub
    ''' <summary>
    ''' Resolves url to a UNC path through FileHelper and hands it back through the ByRef argument;
    ''' a blank url sets it to empty, while an exception is logged and leaves uncPath as the caller
    ''' passed it.
    ''' </summary>
    Public Shared Sub EnsureUncPath(url As String, ByRef uncPath As String)
        Try
            If String.IsNullOrWhiteSpace(url) Then
                Trace.WriteWarning("WISDOMDMFWrapper.EnsureUncPath - url is empty")
                uncPath = String.Empty
                Return
            End If

            uncPath = FileHelper.EnsureUncPathAndCookies(url)
        Catch ex As Exception
            Trace.WriteError($"WISDOMDMFWrapper.EnsureUncPath{ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns silently when filePath is blank, the file is missing or the save dialog produces no
    ''' path.
    ''' </summary>
    Public Shared Sub SaveFile(filePath As String, types As List(Of String))
        Try
            System.Windows.Forms.Integration.WindowsFormsHost.EnableWindowsFormsInterop()
            System.Windows.Forms.Application.EnableVisualStyles()

            DMFApplication.Current.EnsureSynchronizationContext()
            ThreadingHelper.ApplicationThread = Thread.CurrentThread

            If String.IsNullOrWhiteSpace(filePath) Then
                Return
            End If
            If Not File.Exists(filePath) Then
                Return
            End If


            ' Get save location
            Dim target = GetSaveInformation(filePath, types)
            ' Item1 is the local file path, which a rename may have moved, Item2 the list URL and
            ' Item3 the list name; an empty Item1 means nothing should be uploaded.
            If String.IsNullOrEmpty(target.Item1) Then
                Return
            End If
            ' In a known broker process the upload runs here and deletes the local file
            ' afterwards; otherwise it is started on the joinable task factory without waiting and
            ' keeps the local file, so SaveFile returns before that upload ends.
            If IsSandBoxedApp() Then
                UploadFile(target.Item2, target.Item3, target.Item1)
            Else
                DMFApplication.JoinableTaskFactory.RunAsync(Async Function()
                                                                Await UploadFileAsync(target.Item2, target.Item3, target.Item1, False)
                                                            End Function)
            End If
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub
#End Region


#Region "private methods "
    ''' <summary>
    ''' Runs UploadFileAsync through TaskUtility.RunSync with local-file deletion turned on.
    ''' </summary>
    Private Shared Sub UploadFile(saveToUrl As String, listName As String, localFilePath As String)
        TaskUtility.RunSync(Async Function()
                                Await UploadFileAsync(saveToUrl, listName, localFilePath, True)
                            End Function)
    End Sub
    Private Shared Function KnownSandBoxedApps() As IList(Of String)
        Return New List(Of String) From {
            "RallaVikPluginBroker",
            "RallaVikPluginBroker_x64"
        }
    End Function
    ''' <summary>
    ''' Compares the current process name, which has no file extension, case-insensitively against
    ''' each known broker name.
    ''' </summary>
    Private Shared Function IsSandBoxedApp() As Boolean
        Dim currentProcessName = Diagnostics.Process.GetCurrentProcess().ProcessName

        For Each app In KnownSandBoxedApps()
            If currentProcessName.Equals(app, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region

#Region "Dialog "
    ''' <summary>
    ''' Returns three empty strings when the dialog result compares equal to false or the resulting
    ''' file is missing; otherwise it returns the file path, the list's full URL and the list name.
    ''' </summary>
    Public Shared Function GetSaveInformation(filePath As String, types As IList(Of String)) As (String, String, String)
        Dim originalFileInfo = New FileInfo(filePath)
        Dim fileName = UrlUtility.Decode(originalFileInfo.Name)
        ' Grab the file name.
        If String.IsNullOrEmpty(originalFileInfo.Directory.FullName) Then
            Return (String.Empty, String.Empty, String.Empty)
        End If

        ' Show the dialog and get the user's choice
        Dim dlg = ShowSaveDialog(originalFileInfo.FullName, fileName, types)

        If dlg.DialogResult = Not True Then
            Return (String.Empty, String.Empty, String.Empty)
        End If

        ' May return a new path in a fresh subfolder after moving the file; the check below
        ' confirms that the returned path exists.
        filePath = GetRenamedFilePath(dlg, originalFileInfo)

        If String.IsNullOrEmpty(filePath) OrElse Not File.Exists(filePath) Then
            Return (String.Empty, String.Empty, String.Empty)
        End If

        Dim listFullUrl = dlg.ListFullURL
        Dim listName = dlg.ListName

        Return (filePath, listFullUrl, listName)
    End Function

    ''' <summary>
    ''' Recreates the settings from the application's long brand-name resource when none exist or
    ''' the stored brand name is blank; this needs a current WPF application that holds that
    ''' resource.
    ''' </summary>
    Private Shared Sub EnsureSettings()
        If s_settings Is Nothing OrElse String.IsNullOrWhiteSpace(s_settings.GetBrandName()) Then
            ' Ensure the settings are current
            s_settings = New RallaVikSettings(
                System.Windows.Application.Current.Resources("_DMF_BrandNameLong").ToString(),
                "PDFSave",
                "PDFSave",
                "[PDFSave]")
        End If

        ' Make sure the settings are something ... 
        If String.IsNullOrWhiteSpace(s_settings.GetBrandName()) Then
            ' A blank brand name is discarded so the next call rebuilds the settings instead of
            ' keeping an empty one.
            s_settings = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shows the save dialog modally and returns it, so callers can read the user's choices from
    ''' it.
    ''' </summary>
    Private Shared Function ShowSaveDialog(
        localFilePath As String,
        fileName As String,
        types As IList(Of String)) As SaveDialog

        EnsureSettings()

        'use default value in dialog constructor
        Dim defaultFolderUrl = String.Empty

        ' For supported PDF types, the default folder comes from the location PDFHelper reads for
        ' the file; the last-server setting is cleared only when such a location exists.
        If FileHelper.IsSupportedPdfType(localFilePath) Then
            ' Is it location (PDF location) defined?
            defaultFolderUrl = PDFHelper.getDmfLocation(localFilePath)
            If defaultFolderUrl <> String.Empty Then
                ' Remove any previously stored server
                DMFRegistryInterface.SetLastServer(String.Empty)
            End If
        End If

        ' Invalid characters are stripped from the proposed name only when the RemoveInvalidChars
        ' setting is on.
        If DMFSettings.Current.RemoveInvalidChars.Value Then
            fileName = DMFStringProcessing.RemoveInvalidCharacters(fileName, False, True)
        End If

        Dim defaultFolderUri As Uri = Nothing
        Dim defaultServer As Server = Nothing
        ' Without a default folder, both the URI and the server stay Nothing and the dialog's own
        ' defaults apply.
        If Not String.IsNullOrWhiteSpace(defaultFolderUrl) Then
            defaultFolderUri = UrlUtility.CreateUri(defaultFolderUrl)
            defaultServer = ServerCollection.Current(defaultFolderUri)
        End If

        ' The first listed type is preselected; an empty list gives Nothing.
        Dim singleTypeDefault As String = types.FirstOrDefault()

        Dim dlg = New SaveDialog(fileName, types.ToList(), singleTypeDefault, False, defaultFolderUri, defaultServer)
        dlg.ShowDialog()

        Return dlg
    End Function

    ''' <summary>
    ''' Returns the original path unless the dialog name, with the selected type appended, differs
    ''' from it. For example, original "report.pdf", name "summary" and type ".pdf" give
    ''' "summary.pdf", which moves to "&lt;dir&gt;\&lt;random folder&gt;\summary.pdf", while name
    ''' "report" gives "report.pdf" and no move.
    ''' </summary>
    Private Shared Function GetRenamedFilePath(dlg As SaveDialog,
                                               originalFileInfo As FileInfo) As String
        ' Check that a file rename has been requested
        If originalFileInfo.Name.Equals(dlg.FileName, StringComparison.Ordinal) Then
            Return originalFileInfo.FullName
        End If

        Dim newFileName = dlg.FileName
        Dim selectedFileType = dlg.SelectedFileType
        If Not String.IsNullOrWhiteSpace(selectedFileType) AndAlso Not newFileName.EndsWith(selectedFileType) Then
            newFileName += selectedFileType
        End If

        If newFileName.Equals(originalFileInfo.Name, StringComparison.Ordinal) Then
            Return originalFileInfo.FullName
        End If

        ' Create the new directory
        Dim newFolder As String = Path.Combine(originalFileInfo.Directory.FullName, FileHelper.CreateRandomFolderName())
        Dim newDirectory As DirectoryInfo = Directory.CreateDirectory(newFolder)
        ' Get new name
        Dim newFilePath = Path.Combine(newDirectory.FullName, newFileName)
        File.Move(originalFileInfo.FullName, newFilePath)
        Return newFilePath
    End Function

#End Region

#Region "Uploading "
    ''' <summary>
    ''' Switches to the main thread first, then builds a ListFileUploader for the chosen server and
    ''' list, initializes it and uploads the single file; ConfigureAwait(True) resumes on the
    ''' captured context before the upload call.
    ''' </summary>
    Private Shared Async Function UploadFileAsync(saveToUrl As String, listName As String, localFilePath As String, deleteLocalFile As Boolean) As Threading.Tasks.Task
        Await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync()

        Dim fileInfo = New FileInfo(localFilePath)

        ' Grab the server from which the user selected the SaveDialog destination
        Dim dmfTarget As Server = ServerCollection.Current(saveToUrl)

        ' set up the uploader
        Dim uploader = New ListFileUploader(saveToUrl, listName, dmfTarget)
        ' Only the synchronous broker path asks for deletion; the asynchronous path leaves the
        ' local file in place.
        If deleteLocalFile Then
            uploader.DeleteLocalFilesOnComplete(True)
        End If

        Await uploader.InitializeAsync().ConfigureAwait(True)

        Dim filesToBeUploaded = New List(Of RallaVik.DMF.FileOperations.ListFileUploader.FileWithProperties) From {
            New ListFileUploader.FileWithProperties(fileInfo, dmfTarget)
        }

        ' Perform the upload
        Await uploader.UploadFilesAsync(filesToBeUploaded)
    End Function
#End Region

End Class
