Public Class WindowsUtils
    ''' <summary>
    ''' Creates the folder only when it is missing and hands back the same path. There is no
    ''' caching, so every getter checks the disk on each call.
    ''' </summary>
    Private Shared Function EnsurePath(path As String) As String
        If Not IO.Directory.Exists(path) Then
            MkDir(path)
        End If
        Return path
    End Function

    Public Shared Function RallaVikRoamingAppDataRoot() As String
        Return EnsurePath(String.Format("{0}\RallaVik DMF", Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)))
    End Function

    Public Shared Function TempLocation() As String
        ' This lies directly under local AppData, not inside the RallaVik DMF folder like the
        ' others.
        Return EnsurePath(String.Format("{0}\Temp", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)))
    End Function

    Public Shared Function RallaVikLocalAppDataRoot() As String
        Return EnsurePath(String.Format("{0}\RallaVik DMF", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)))
    End Function

    Public Shared Function TraceLocation() As String
        ' Tracing goes under local AppData, while cache, licence and store go under roaming
        ' AppData and so follow a roaming profile.
        Return EnsurePath(String.Format("{0}\Tracing", RallaVikLocalAppDataRoot))
    End Function

    Public Shared Function CacheLocation() As String
        Return EnsurePath(String.Format("{0}\Cache", RallaVikRoamingAppDataRoot))
    End Function

    Public Shared Function LicenceLocation() As String
        Return EnsurePath(String.Format("{0}\Licence", RallaVikRoamingAppDataRoot))
    End Function

    Public Shared Function StoreLocation() As String
        Return EnsurePath(String.Format("{0}\Store", RallaVikRoamingAppDataRoot))
    End Function

    ''' <summary>
    ''' Makes the window with the given handle the owner of the WPF window, which then opens
    ''' centred on it. A handle that is no window makes ShowDialog throw a Win32Exception.
    ''' </summary>
    Public Shared Sub SetCentering(window As System.Windows.Window, ownerHandle As IntPtr)
        Dim helper As New System.Windows.Interop.WindowInteropHelper(window)
        helper.Owner = ownerHandle
        window.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
    End Sub
End Class
