' Fetches the version history XML and the site locale for one file, running both lookups at the
' same time on two threads and combining them into a miveRenFileVersions. Each public
' getFileVersions overload stores its target and service clients in fields, overwriting those of
' any earlier call. It then calls the private worker, which starts getVersions and getCulture,
' joins both threads and rethrows any exception they stored. The threads share their results only
' through the node, CultureInfo, sitePath and threadError fields.
Imports System.Globalization
Imports System.ServiceModel
Imports System.Threading
Imports System.Web
Imports System.Xml.Linq
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.ServiceProxy.Cache
Imports RallaVik.DMF.ServiceTypes
Imports RallaVik.SharePoint.Types

Public Class DMFFileInfoRetriever

    Public Property CurrentServer As Server

    Public Property CultureInfo As CultureInfo

    ''' <summary>
    ''' An empty or whitespace weburl leaves sitePath unset, so getCulture later derives it from the
    ''' file URL.
    ''' </summary>
    Public Sub New(currentserver As Server, weburl As String)
        Me.CurrentServer = currentserver
        If Not String.IsNullOrWhiteSpace(weburl) Then
            sitePath = weburl
        End If
    End Sub


    Private node As XElement
    Private filePath As Uri
    Private service As VersionsServiceClient
    Private dmfService As DMFServiceClient
    Private listid As String
    Private uniqueid As String
    ''' <summary>
    ''' Once getCulture derives this value, it stays set for later calls on the same instance.
    ''' </summary>
    Public sitePath As String
    Private threadError As Exception

    Public Function getFileVersions(filePath As Uri, listid As String, uniqueid As String) As miveRenFileVersions
        If filePath Is Nothing Then Throw New ArgumentNullException("filePath")

        service = New VersionsServiceClient(filePath.OriginalString, CurrentServer)
        dmfService = New DMFServiceClient(filePath.OriginalString, CurrentServer)
        Me.filePath = filePath
        Me.listid = listid
        Me.uniqueid = uniqueid
        Return getFileVersions()
    End Function
    Public Function getFileVersions(filePath As Uri, folderurl As Uri, listid As String, uniqueid As String) As miveRenFileVersions
        If filePath Is Nothing Then Throw New ArgumentNullException("filePath")

        ' Unlike the other overload, the clients here are bound to folderurl, while filePath is
        ' still the URL that gets queried.
        service = New VersionsServiceClient(folderurl.OriginalString, CurrentServer)
        dmfService = New DMFServiceClient(folderurl.OriginalString, CurrentServer)
        Me.filePath = filePath
        Me.listid = listid
        Me.uniqueid = uniqueid
        Return getFileVersions()
    End Function
    ''' <summary>
    ''' Gets the versions and culture for a single file.
    ''' </summary>
    ''' <returns>A new instance of the miveRenFileVersions collection relating to a single file.</returns>
    Private Function getFileVersions() As miveRenFileVersions

        If service Is Nothing Then Throw New ArgumentNullException("service")

        ' Cleared so that an error from a previous call is not rethrown.
        threadError = Nothing

        Dim getVersionsThread As New Thread(New ParameterizedThreadStart(AddressOf getVersions))
        ' The thread receives the current value of sitePath when it starts, so if getCulture fills
        ' sitePath in later, the versions request still uses the value passed here.
        getVersionsThread.Start(sitePath)

        Dim getCultureThread As New Thread(New ParameterizedThreadStart(AddressOf getCulture))
        getCultureThread.Start()

        ' Wait for both threads to complete:
        getVersionsThread.Join()
        getCultureThread.Join()

        ' If both threads fail, only the exception written last is reported.
        If threadError IsNot Nothing Then
            Throw New Exception("Error occured in thread.", threadError)
        End If

        Return New miveRenFileVersions(node, Me.CultureInfo)
    End Function

    ''' <summary>
    ''' The inner private function executed by the thread to get the versions for a given file.
    ''' </summary>
    Private Sub getVersions(state As Object)
        Dim fileUrl As String = filePath.OriginalString
        Dim versionSitePath As String = CStr(state)

        Try
            ' Lite servers use only GetVersions, while other servers use GetVersionData, which
            ' takes just the file URL.
            If CurrentServer.IsLite Then
                'Just use GetVersions
                node = XElement.Parse((service.GetVersions(fileUrl, versionSitePath, listid, uniqueid).OuterXml))
            Else
                node = XElement.Parse(dmfService.GetVersionData(fileUrl).OuterXml)
            End If

        Catch ex As Exception
            ' Falls back to GetVersions only when the server rejects the GetVersionData SOAP
            ' action or answers 404. Any other error skips the fallback and is recorded below.
            If ex.Message = "Server did not recognize the value of HTTP Header SOAPAction: http://www.rallavik.com.au/DMF/MessageServer/GetVersionData." OrElse ex.Message.ToUpper().Contains("404: NOT FOUND") Then
                'Some down level machines do not support this. Drop down to old level.
                Try
                    node = XElement.Parse((service.GetVersions(fileUrl, versionSitePath, listid, uniqueid).OuterXml))
                    Return
                Catch ex2 As Exception
                    ' If the fallback also fails, the error is traced and stored in threadError.
                    threadError = ex2
                    Trace.WriteError("Error retrieving versions for item " & filePath.OriginalString & "." & ex2.ToString)
                    Return
                End Try
            End If

            threadError = ex
            Trace.WriteError("Error retrieving versions for item " & filePath.OriginalString & "." & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The inner private function executed by the thread to get the list culture info.
    ''' </summary>
    Private Sub getCulture(state As Object)

        Try
            Dim fileName As String
            ' For example, a file URL ending "/sites/a/Docs/My%20File.docx" decodes to
            ' ".../Docs/My File.docx". Cutting off "My File.docx" and trimming the slash leaves
            ' ".../sites/a/Docs".
            If String.IsNullOrWhiteSpace(sitePath) Then
                sitePath = HttpUtility.UrlDecode(filePath.OriginalString)
                fileName = IO.Path.GetFileName(sitePath)
                sitePath = sitePath.Substring(0, sitePath.Length - fileName.Length).TrimEnd("/".ToCharArray())
            Else
                fileName = IO.Path.GetFileName(filePath.OriginalString)
            End If
            ' The site's LocaleID becomes the culture of the result. Unlike getVersions, this
            ' method stores its errors without tracing them.
            Dim miveRenSite As miveRenSite = SiteCache.Default.GetSite(New Uri(sitePath), Me.CurrentServer)
            Dim culture As New CultureInfo(miveRenSite.LocaleID)
            CultureInfo = culture
        Catch ex As Exception
            threadError = ex
        End Try

    End Sub


End Class
