Imports Aspose.Words.Replacing
Imports System.Text.RegularExpressions
Imports System.Linq
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceTypes.DMFExceptions
Imports System.Windows.Forms
Imports DMFUtilities.StringUtils
Imports Aspose.Pdf
Imports RallaVik.DMF.ServiceTypes.ServiceContracts
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml
Imports System.Diagnostics
Imports System.Windows
Imports System.Xml.Linq
Imports System.ServiceModel.Description
Imports RallaVik.DMF.ServiceTypes.DMFExceptions.ProfileExceptions
Imports System.Reflection.MethodInfo
Imports RallaVik.DMF.ServiceTypes.DMFExceptions.AclExceptions


''' <summary>
''' Tells SharePoint Online, OneDrive, on-premises and Lite servers apart, matches URLs to
''' configured servers, and keeps the search server list in step with the registry.
''' </summary>
Public Class ServerUtils
    ''' <summary>
    ''' Determines if the URL is Office 365: SPO or OneDrive
    ''' </summary>
    ''' <param name="url">a SharePoint website or folder URL</param>
    ''' <returns></returns>
    Public Shared Function Is365(url As String) As Boolean
        ' Null or blank input returns False rather than failing on Uri creation.
        If String.IsNullOrWhiteSpace(url) Then Return False
        Dim serverUrl = UrlUtility.GetServerUrlFromUrl(url)
        If String.IsNullOrWhiteSpace(serverUrl) Then Return False
        Return Is365FromServerUrl(serverUrl)
    End Function

    Private Shared Function Is365FromServerUrl(serverUrl As String) As Boolean
        Return Is365(New Uri(serverUrl))
    End Function

    ''' <summary>
    ''' computes whether the server corresponding to this URL is a SharePoint Lite (latest version) server;
    ''' uses the value returned by the server lookup, if available; otherwise, assumes it is Lite for backwards compatibility
    ''' </summary>
    ''' <param name="url">a single server's URL</param>
    ''' <returns></returns>
    Public Shared Function IsLite(url As String) As Boolean
        Try
            Dim serverUrl = UrlUtility.GetServerUrlFromUrl(url)
            ' Office 365 URLs count as Lite without a server lookup.
            If Is365FromServerUrl(url) Then Return True
            Dim preferredServer As RallaVik.DMF.ServiceTypes.Server = ServerCollection.Current(serverUrl)
            ' A server with no stored IsLite value is treated as Lite.
            Return Not preferredServer.IsLite.HasValue OrElse preferredServer.IsLite.Value
        Catch ex As Exception
            ' Any failure, including an unknown or unparsable server, also falls back to Lite.
            Return True
        End Try
    End Function

    Public Shared Function IsLite(uri As Uri) As Boolean
        Return IsLite(uri.OriginalString)
    End Function

    Public Shared Function Is365(uri As Uri) As Boolean
        Return RallaVik.SharePoint.WebServices.Core.UrlUtility.IsSharePointOnline(uri)
    End Function

    Public Shared Function IsOneDrive(url As String) As Boolean
        Dim parsedUri As Uri = Nothing
        If Not UrlUtility.TryCreateUri(url, parsedUri) Then Return False
        Return IsOneDrive(parsedUri)
    End Function

    Public Shared Function IsOneDrive(uri As Uri) As Boolean
        Return RallaVik.SharePoint.WebServices.DMF.SPOUtility.IsOneDrive(uri)
    End Function

    ''' <summary>
    ''' Only the SharePoint 2010 build type supports the path selector. Any error while
    ''' getting the build type gives False.
    ''' </summary>
    Public Shared Function ServerSupportsPathSelector(url As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(url) Then Return False

            Dim build = ServerCollection.GetServerBuildType(url)
            Return build = ServerBuildType.SP2010
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' finds a server in the supplied list of servers matching the provided URL
    ''' </summary>
    ''' <param name="url">searched for URL</param>
    ''' <param name="servers">list of servers to match against</param>
    ''' <returns></returns>
    Public Shared Function GetMatchingServer(url As String, servers As IList(Of Server)) As Server
        Dim match As Server
        Try
            If String.IsNullOrWhiteSpace(url) Then Return Nothing
            ' An empty list returns Nothing without parsing the URL.
            If servers Is Nothing OrElse Not servers.Any Then Return Nothing

            ' Only scheme, host and port are compared, so sites on the same host match the
            ' first server listed for that host.
            Dim searchedAuthority = New Uri(url).GetLeftPart(UriPartial.Authority).TrimEnd("/")
            For Each candidate In servers
                Dim serverAuthority = candidate.path.GetLeftPart(UriPartial.Authority).TrimEnd("/")
                If searchedAuthority.Equals(serverAuthority, StringComparison.CurrentCultureIgnoreCase) Then
                    match = candidate
                    Exit For
                End If
            Next
        Catch
            match = Nothing
        End Try
        Return match
    End Function

    Public Shared Function GetServerDisplayName(title As String, url As String) As String
        Try
            ' Unknown style values and failures reading the setting fall back to the title.
            Select Case CType(DMFSettings.Current.SiteNamesStyle.Value, WebAppDisplayNameStyle)
                Case WebAppDisplayNameStyle.TitleOnly
                    Return title

                Case WebAppDisplayNameStyle.UrlOnly
                    Return url

                Case WebAppDisplayNameStyle.Both
                    Return String.Format("{0} ({1})", title, url)

                Case Else
                    Return title
            End Select
        Catch
            Return title
        End Try
    End Function

    ''' <summary>
    ''' Returns True if the server's build type is undetermined or SharePoint 2013
    ''' </summary>
    ''' <param name="url">a URL of a server or a folder on the server</param>
    ''' <returns></returns>
    Public Shared Function IsBuildTypeNoneOr2013(url As String) As Boolean
        Dim build = ServerCollection.GetServerBuildType(url)
        Return build = ServerBuildType.None OrElse build = ServerBuildType.Sp2013
    End Function

    ''' <summary>
    ''' Modifies the supplied collection of servers by adding servers that are marked for search, but not found in the collection
    ''' and removing servers that are not marked for search or are not found in the server list returned by RegistryService.
    ''' </summary>
    ''' <param name="searchServers">collection of servers to modify</param>
    Public Shared Sub UpdateSearchServersCollection(searchServers As IList(Of Server))
        ' Edits the caller's list in place and returns nothing.
        If searchServers Is Nothing Then Return

        Dim servers As List(Of Server) = Nothing
        ' The lambda runs on the registry channel and fills servers; servers is only read
        ' after the call returns.
        ServiceClient.RegistryServiceNoCallBack.RunOnChannel(Sub(proxy As IRegistryServicesNoCallBack)
                                                                 servers = proxy.GetServers
                                                             End Sub)

        ' If the registry returns no servers, the list is left unchanged rather than emptied.
        If servers Is Nothing OrElse Not servers.Any Then Return

        For Each registeredServer In servers
            ' The match is by authority only, so a search-list entry on the same host stands
            ' for this registered server.
            Dim match = ServerUtils.GetMatchingServer(registeredServer.path.OriginalString.TrimEnd("/"c), searchServers)
            If registeredServer.search AndAlso match Is Nothing Then
                'servers that should be in the collection, but are not, are added here
                searchServers.Add(registeredServer)
            ElseIf Not registeredServer.search AndAlso match IsNot Nothing Then
                'servers in the collection that are not marked for search are removed here
                searchServers.Remove(match)
            End If
        Next

        'servers that are no longer returned by the server lookup are removed here
        Call (From s In searchServers
            Where ServerUtils.GetMatchingServer(s.path.OriginalString.TrimEnd("/"c), servers) Is Nothing
            Select s).ToList.ForEach(Sub(d) searchServers.Remove(d))
    End Sub

End Class

Public Class Settings
    ''' <summary>
    ''' Exactly three instances exist, because the constructor is private. They can be compared
    ''' by reference.
    ''' </summary>
    Public Class TitleFieldOption
        Public Shared NeverShow As TitleFieldOption
        Public Shared Show As TitleFieldOption
        Public Shared ShowAndPrompt As TitleFieldOption
        Public Shared AvailableOptions As New List(Of TitleFieldOption)
        ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property
        Private _id As Integer

        ReadOnly Property Text() As String
            Get
                Return _text
            End Get
        End Property
        Private _text As String

        Public Shared ReadOnly Property selectedOption() As TitleFieldOption
            Get
                ' The stored integer is mapped back to one of the shared instances.
                Return getOption(DMFSettings.Current.TitleField.Value)
            End Get
        End Property

        Public Shared Sub saveOption(opt As TitleFieldOption)
            ' Only the Id is persisted, so ids 0, 1 and 2 must stay stable.
            DMFSettings.Current.TitleField.Value = opt.Id
        End Sub

        Private Shared Function getOption(ByVal Id As Integer) As TitleFieldOption
            Select Case Id
                Case 0
                    Return TitleFieldOption.NeverShow
                Case 1
                    Return TitleFieldOption.Show
                Case 2
                    Return TitleFieldOption.ShowAndPrompt
                ' Unknown stored ids read as NeverShow.
                Case Else
                    Return TitleFieldOption.NeverShow
            End Select
        End Function

        Shared Sub New()
            ' Instances must be created before they are added, or the list would hold Nothing.
            Settings.TitleFieldOption.NeverShow = New Settings.TitleFieldOption(0, DMFLanguageCentre._Hidden())
            Settings.TitleFieldOption.Show = New Settings.TitleFieldOption(1, DMFLanguageCentre._Show())
            Settings.TitleFieldOption.ShowAndPrompt = New Settings.TitleFieldOption(2, DMFLanguageCentre._AlwaysShowAndPrompt())
            Settings.TitleFieldOption.AvailableOptions.Add(Settings.TitleFieldOption.NeverShow)
            Settings.TitleFieldOption.AvailableOptions.Add(Settings.TitleFieldOption.Show)
            Settings.TitleFieldOption.AvailableOptions.Add(Settings.TitleFieldOption.ShowAndPrompt)
        End Sub
        Private Sub New(ByVal optionId As Integer, ByVal optionText As String)
            Me._id = optionId
            Me._text = optionText
        End Sub
    End Class
End Class

Public Class SPHelper
    Public Shared Function getListItemByPath(ByVal svc As DMFServiceClient, ByVal weburl As String, ByVal sFullFilePath As String, sFileUniqueId As String, ByVal listId As String) As RallaVik.SharePoint.Types.miveRenListItem
        Dim xml As New XmlDocument
        Dim result As RallaVik.SharePoint.Types.miveRenListItem = Nothing

        Dim itemsDic As New Dictionary(Of String, String)
        itemsDic.Add(sFullFilePath, sFileUniqueId)

        ' The dictionary maps one path to its unique id, so at most one item is expected.
        Dim node = svc.GetListItemsFromPath(weburl, itemsDic, listId)

        ' Only the first child node is used. Nothing is returned when the response has no
        ' children.
        If node.ChildNodes.Count > 0 Then result = RallaVik.SharePoint.Types.miveRenListItem.CreateFromXML(node.ChildNodes(0))

        Return result
    End Function

    Public Shared Function getListItemByUniqueID(ByVal svc As DMFServiceClient, ByVal listName As String, ByVal webID As Guid, uniqueID As String) As RallaVik.SharePoint.Types.miveRenListItem
        Dim xml As New XmlDocument
        Dim result As RallaVik.SharePoint.Types.miveRenListItem

        Dim n As XmlNode = svc.GetListItem(webID.ToString, listName, uniqueID)

        ' A Nothing response is turned into an exception instead of a null item.
        If n Is Nothing Then
            Throw New Exception("XmlNode n is null")
        End If

        Try
            result = New RallaVik.SharePoint.Types.miveRenListItem(n)
        Catch
            ' Logs the raw XML so the failing input can be seen, then rethrows the original
            ' exception.
            Trace.WriteError("Error creating miveRenListItem with following XML: " & Environment.NewLine & n.OuterXml & Environment.NewLine & "Rethrowing Exception.")
            Throw
        End Try

        Return result
    End Function

    Public Shared Function getListItemByID(ByVal svc As DMFServiceClient, ByVal listId As String, ByVal listName As String, ByVal webID As Guid, itemID As String) As RallaVik.SharePoint.Types.miveRenListItem
        Dim xml As New XmlDocument
        Dim result As RallaVik.SharePoint.Types.miveRenListItem

        Dim n As XmlNode = svc.GetListItemByID(webID.ToString, listId, listName, itemID)
        result = New RallaVik.SharePoint.Types.miveRenListItem(n)

        Return result
    End Function

End Class
