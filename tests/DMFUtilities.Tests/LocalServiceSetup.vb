Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes

''' <summary>
''' Runs the library as the local service process does: DMFSettings and ServerCollection then take
''' the user options and servers from these callbacks instead of calling the service. The options
''' live in the registry (Mono's emulation) and in a store folder under the temp folder.
''' </summary>
Friend Module LocalServiceSetup
    Private ReadOnly s_lock As New Object
    Friend Options As UserOptions
    Friend Servers As New List(Of Server)

    Friend Sub Ensure()
        SyncLock s_lock
            If Options IsNot Nothing Then Return
            Options = New UserOptions(IO.Path.Combine(IO.Path.GetTempPath(), "DMFUtilities.Tests"))
            LocalServiceCallbacks.SetIsLocalServiceProcess(Function() Options, Function() Servers, Function(url) ServerBuildType.None)
        End SyncLock
    End Sub

    Friend Function NewServer(title As String, url As String) As Server
        Dim s = Server.GetNewServer()
        s.Title = title
        s.path = New Uri(url)
        Return s
    End Function
End Module
