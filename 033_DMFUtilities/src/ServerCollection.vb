' Keeps one process-wide list of Server objects from the registry service for UI data binding.
' Outside the local service process, Current hands out a lazily built cached collection that
' GetServerCollection fills over the service channel. Reload and the ServersUpdated handler only
' swap in a new Lazy, so the next Current read fetches again, and SaveChanges sends the cached
' list back. Inside the local service process nothing is cached: Current and GetServerBuildType go
' through LocalServiceCallbacks, and Save refuses to run.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports RallaVik.SharePoint.Types
Imports RallaVik.SharePoint.WebServices
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports System.Threading.Tasks
Imports Microsoft.VisualBasic.ApplicationServices

''' <summary>
''' Maintains an in-memory singleton of Servers to serve data-binding to the UI.
''' </summary>
<DataContract()>
Public Class ServerCollection
    Implements System.Collections.IEnumerable

    ''' <summary>
    ''' Nothing is fetched until Value is first read; Reload and the Current setter replace the
    ''' whole Lazy rather than its contents.
    ''' </summary>
    Private Shared s_current As New Lazy(Of ServerCollection)(Function() GetServerCollection)

    ''' <summary>
    ''' The local service process skips the subscription, since its Current reads the callback on
    ''' every call and has no cache to refresh.
    ''' </summary>
    Shared Sub New()
        If Not LocalServiceCallbacks.IsLocalServiceProcess Then
            AddHandler RegistryServiceEvents.Current.ServersUpdated, AddressOf OnServersUpdated
        End If
    End Sub

    Public Shared Property Current() As ServerCollection
        Get
            ' Every read here builds a new collection from the callback, so changes to one
            ' returned instance are not seen by the next read; a Nothing result gives an empty
            ' collection.
            If LocalServiceCallbacks.IsLocalServiceProcess Then
                Dim servers As New ServerCollection
                Dim d As List(Of Server) = LocalServiceCallbacks.GetServersCallback.Invoke
                If IsNothing(d) = False Then
                    servers._servers = d
                End If
                Return servers
            Else
                ' A cache that was built but is empty counts as a stale load, so Reload swaps the
                ' Lazy and the Value read below fetches again; a cache never built is left for
                ' Value to build.
                If s_current.IsValueCreated Then
                    If s_current.Value.Count = 0 Then
                        Reload()
                    End If
                End If
                Return s_current.Value 'lazy loading will instantiate the value here
            End If
        End Get
        Set(value As ServerCollection)
            s_current = New Lazy(Of ServerCollection)(Function() value)
        End Set
    End Property
    Private Shared Function GetServerCollection() As ServerCollection
        Dim sc As New ServerCollection

        Dim servers As List(Of Server) = Nothing
        ' Each server goes through Add, so a later one whose title or path matches an earlier one
        ' is dropped, yet its search-tree config is still pushed, keyed by its path's
        ' AbsolutePath, in one extra service call per server.
        ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy As IRegistryServicesNoCallBack)
                                                                 servers = proxy.GetServers()
                                                             End Sub)
        If IsNothing(servers) = False Then
            For Each s In servers
                sc.Add(s)
                'Set the variable for other applications to consume
                If IsNothing(s.SearchSiteTreeConfig) = False Then
                    ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy As IRegistryServicesNoCallBack)
                                                                             proxy.SetSearchSiteTreeConfig(s.path.AbsolutePath, s.SearchSiteTreeConfig.ToString)
                                                                         End Sub)
                End If
            Next
        End If

        Return sc
    End Function
    ''' <remarks>
    ''' This is slow.
    ''' </remarks>
    Public Shared Sub Reload()
        ' Fetches nothing now; the slow service call waits for the next Current read, and
        ' instances already handed out keep their old data.
        s_current = New Lazy(Of ServerCollection)(Function() GetServerCollection)
    End Sub
    Public Shared Sub SaveChanges()
        ' Skips the save when nothing was ever loaded, so saving never triggers a fetch.
        If s_current.IsValueCreated Then
            s_current.Value.Save()
        End If
    End Sub
    Private _servers As New List(Of Server)
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _servers.GetEnumerator
    End Function
    Public Function GetServers() As List(Of Server)
        Return _servers
    End Function
    Public Sub Add(ByVal server As Server)
        ' The check goes through the name indexer, so a title that matches another server's title,
        ' path, or host and port is dropped without notice.
        If IsNothing(Me.Item(server.Title)) Then
            _servers.Add(server)
        End If
    End Sub
    Public Sub Remove(ByVal server As Server)
        _servers.Remove(server)
    End Sub
    Public ReadOnly Property Count() As Integer
        Get
            Return _servers.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal i As Integer) As Server
        Get
            Return _servers(i)
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal serverName As String) As Server
        Get
            Try
                If String.IsNullOrEmpty(serverName) Then Return Nothing
                Dim slash() As Char = {"/"c}
                For Each s As Server In _servers
                    If s.Title.Trim(slash) = serverName.Trim(slash) Then
                        Return s
                    End If
                    If Not IsNothing(s.path) AndAlso s.path.OriginalString.Trim(slash) = serverName.Trim(slash) Then
                        Return s
                    End If
                Next
                Try
                    If serverName.ToLower.StartsWith("http") Then
                        Dim serverUri As Uri = New Uri(serverName)
                        For Each s As Server In _servers
                            If IsNothing(s.path) Then Continue For
                            If s.path.GetLeftPart(UriPartial.Authority) = New Uri(serverName.Trim(slash)).GetLeftPart(UriPartial.Authority) Then
                                Return s
                            End If
                            If s.path.Host = serverUri.Host Then
                                If s.path.Port = serverUri.Port Then
                                    Return s
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal serverPath As Uri) As Server
        Get
            For Each p As Server In _servers
                ' The first pass needs the whole address, ignoring case; only if none matches does
                ' the second pass accept a server on the same host and port.
                If Not IsNothing(p.path) AndAlso p.path.ToString.ToLower = serverPath.ToString.ToLower Then
                    Return p
                End If
            Next
            For Each p As Server In _servers
                If Not IsNothing(p.path) AndAlso p.path.Host = serverPath.Host Then
                    If p.path.Port = serverPath.Port Then
                        Return p
                    End If
                End If
            Next
            Return Nothing
        End Get
    End Property
    Private Shared Sub OnServersUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
        'Other instances have writen to the servers. 
        'Lets refresh this collection to keep its data in sync.
        Reload()
    End Sub

    Public Shared Function GetServerBuildType(url As String) As ServerBuildType
        ' Outside the local service process, result starts as Nothing and takes whatever the proxy
        ' returns.
        If LocalServiceCallbacks.IsLocalServiceProcess Then Return LocalServiceCallbacks.GetServerBuildTypeCallback.Invoke(url)
        Dim result As ServerBuildType = Nothing
        ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy As IRegistryServicesNoCallBack)
                                                                 result = proxy.GetServerBuildType(url)
                                                             End Sub)
        Return result
    End Function

    Public Sub Save()
        ' Elsewhere the whole list is handed to RunOnChannelAsync, and Save itself awaits nothing.
        If LocalServiceCallbacks.IsLocalServiceProcess Then
            Throw New InvalidOperationException("Use local service methods to save servers when in the local service process.")
        Else
            ServiceClient.RegistryServiceNoCallBack.RunOnChannelAsync(Async Function(proxy As IRegistryServicesNoCallBack) As Task
                                                                          Await proxy.SaveServersAsync(_servers)
                                                                      End Function)
        End If
    End Sub

End Class
