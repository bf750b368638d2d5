Imports System.Runtime.InteropServices
Imports System.Threading
Imports RallaVik.DMF.Utilities

<ProgId("DMFWindowsUtils_NET.WindowsUtils")>
Public Class DMFWindowsUtils
    Inherits DMFUtilities.WindowsUtils

    Private Const CSIDL_DESKTOP As Integer = &H0
    'these next three are similar - but not providing a handle can cause problems...
    'CSIDL_PERSONAL with a file userprofiles/my name/my documents as defined by user. 
    'not sure the difference between these
    'CSIDL_PROFILE, CSIDL_MYDOCUMENTS, CSIDL_PERSONAL
    Private Const CSIDL_PERSONAL As Integer = &H5

    Private Declare Ansi Function SHGetSpecialFolderPath Lib "shell32.dll" Alias "SHGetSpecialFolderPathA" (ByVal hwnd As Integer, ByVal lpszPath As String, ByVal nFolder As Integer, ByVal fCreate As Boolean) As Boolean

    Private Declare Ansi Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer


    ''' <summary>
    ''' Blocks the calling thread, then pumps queued window messages; any error is ignored.
    ''' </summary>
    Public Sub SystemSleep(ByVal dwMilliseconds As Int32)
        On Error Resume Next
        System.Threading.Thread.Sleep(dwMilliseconds)
        Application.DoEvents()
    End Sub

    Public Function GetMyDocumentsLocation()
        On Error Resume Next

        Dim lResult As Integer
        'I don't understand this one bit
        'but it's documented
        'see MSKB Q131030
        Dim strPath As String

        ' The API fills a 255-character buffer; the path ends at the first null character it
        ' writes.
        strPath = Space$(255)
        ' Window handle 0 and fCreate False mean the folder is only looked up, never created.
        lResult = SHGetSpecialFolderPath(0, strPath, CSIDL_PERSONAL, False)
        strPath = Left$(strPath, InStr(strPath, vbNullChar) - 1)

        GetMyDocumentsLocation = strPath

        'reset error object
        Err.Clear()
    End Function

    Public Function GetDesktopLocation() As String
        On Error Resume Next

        Dim lResult As Integer
        'I don't understand this one bit
        'but it's documented
        'see MSKB Q131030
        Dim strPath As String

        ' Same buffer handling as GetMyDocumentsLocation, for the desktop folder.
        strPath = Space$(255)
        lResult = SHGetSpecialFolderPath(0, strPath, CSIDL_DESKTOP, False)
        strPath = Left$(strPath, InStr(strPath, vbNullChar) - 1)

        GetDesktopLocation = strPath

        'reset error object
        Err.Clear()
    End Function

    ''' <summary>
    ''' Starts at the last download location and saves the new choice only on OK; Cancel returns an
    ''' empty string.
    ''' </summary>
    Public Function BrowseFolder(Optional ByRef Caption As String = "") As String
        On Error Resume Next

        Dim objFolderSelect As System.Windows.Forms.FolderBrowserDialog

        objFolderSelect = New System.Windows.Forms.FolderBrowserDialog

        objFolderSelect.Description = Caption
        objFolderSelect.SelectedPath = DMFUtilities.DMFRegistryInterface.GetLastDownloadLocation()
        If (objFolderSelect.ShowDialog() = DialogResult.OK) Then
            BrowseFolder = objFolderSelect.SelectedPath
            DMFUtilities.DMFRegistryInterface.SetLastDownloadLocation(BrowseFolder)
        Else
            BrowseFolder = ""
        End If

        objFolderSelect.Dispose()
        objFolderSelect = Nothing
    End Function

    Public Sub OpenWebPageInBrowser(ByRef sURL As String)
        On Error Resume Next

        ' Show command 1 is SW_SHOWNORMAL; the shell picks the program that opens the URL.
        ShellExecute(0, "open", sURL, vbNullString, vbNullString, 1)
        ' Only errors raised by the call are traced; the user sees no message.
        If Err.Number <> 0 Then
            DMFUtilities.Trace.WriteError("OpenWebPageInBrowser" & Environment.NewLine & CStr(Err.Number) & Environment.NewLine & Err.Description)
        End If
    End Sub

End Class
