' Client proxy that calls a remote SOAP web service over HTTP, giving each remote operation one
' blocking function and two asynchronous overloads. Each blocking function packs its arguments
' into an object array in parameter order, sends it through the inherited Invoke, and casts
' elements of the returned array back to the declared types. Each asynchronous call goes through
' the overload that takes userState. That overload creates the operation's completion delegate on
' first use and starts InvokeAsync. The base class later calls the matching private handler, which
' raises the operation's Completed event with its own event-argument type. The cached delegate
' fields and the events are state shared by every call of the same operation on one proxy
' instance.
Namespace RallaVik.DMF.Service.MOSS

Partial Public Class MessageService2007MOSS
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' The action string identifies the operation to the server. Literal use with Wrapped style
    ''' sends the arguments as child elements of one wrapper element in the request namespace. The
    ''' parameter names therefore become element names on the wire, so renaming sWebURL or sFilter
    ''' changes the message the server receives.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/FindUsersAndGroups", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function FindUsersAndGroups(ByVal sWebURL As String, ByVal sFilter As String) As System.Xml.XmlNode
        ' Invoke finds this function's serialization metadata by the name string, so the string
        ' must match the function name exactly. The array must list the arguments in the same
        ' order as the signature. The call blocks until the response arrives; a server error comes
        ' back as a SoapException and a transport failure as a WebException.
        Dim results() As Object = Me.Invoke("FindUsersAndGroups", New Object() {sWebURL, sFilter})
        ' Element 0 of the response array is the operation's return value, cast straight to
        ' XmlNode; an absent result element gives Nothing rather than an exception.
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    ''' <summary>
    ''' Passes Nothing as userState, so several of these calls can be outstanding at once, but none
    ''' of them can later be singled out for CancelAsync.
    ''' </summary>
    Public Overloads Sub FindUsersAndGroupsAsync(ByVal sWebURL As String, ByVal sFilter As String)
        Me.FindUsersAndGroupsAsync(sWebURL, sFilter, Nothing)
    End Sub

    Public Overloads Sub FindUsersAndGroupsAsync(ByVal sWebURL As String, ByVal sFilter As String, ByVal userState As Object)
        ' The completion delegate is built on the first asynchronous call and cached in the field,
        ' so later calls reuse one delegate instead of allocating a new one each time.
        If (Me.FindUsersAndGroupsOperationCompleted Is Nothing) Then
            Me.FindUsersAndGroupsOperationCompleted = AddressOf Me.OnFindUsersAndGroupsOperationCompleted
        End If
        ' InvokeAsync returns at once. The base class captures the caller's synchronization
        ' context and posts the completion callback through it, so in a UI application the handler
        ' runs on the calling thread. A non-Nothing userState that is already tied to a pending
        ' call makes this throw.
        Me.InvokeAsync("FindUsersAndGroups", New Object() {sWebURL, sFilter}, Me.FindUsersAndGroupsOperationCompleted, userState)
    End Sub

    Private Sub OnFindUsersAndGroupsOperationCompleted(ByVal arg As Object)
        ' Checks the event's hidden backing field (named after the event with Event appended) so
        ' the event arguments are only built when someone is listening. With no handler attached,
        ' the result and any error are dropped without notice.
        If (Not (Me.FindUsersAndGroupsCompletedEvent) Is Nothing) Then
            ' The base class passes the InvokeCompletedEventArgs as a plain Object, so it is cast
            ' back here before its parts are read.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results can be Nothing when Error is set or Cancelled is True, so a handler has to
            ' test those two before reading any result from the new event arguments.
            RaiseEvent FindUsersAndGroupsCompleted(Me, New FindUsersAndGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Only sFarmID and sContext go into the request array; xmlReason is not sent and is only
    ''' filled from the response, so a value passed in by the caller is overwritten.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/IsFarmLicensed", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function IsFarmLicensed(ByVal sFarmID As String, ByVal sContext As String, ByRef xmlReason As System.Xml.XmlNode) As Boolean
        Dim results() As Object = Me.Invoke("IsFarmLicensed", New Object() {sFarmID, sContext})
        ' The response array carries the return value at index 0 and the reason node at index 1.
        ' For example, a reply meaning "not licensed" with a reason element gives {False, node}:
        ' xmlReason becomes node and the function returns False. xmlReason is assigned first, so
        ' it is set before the return value is cast.
        xmlReason = CType(results(1), System.Xml.XmlNode)
        ' CType turns a Nothing element into False, so a reply without a result value reads the
        ' same as an explicit "not licensed".
        Return CType(results(0), Boolean)
    End Function

    Public Overloads Sub IsFarmLicensedAsync(ByVal sFarmID As String, ByVal sContext As String)
        Me.IsFarmLicensedAsync(sFarmID, sContext, Nothing)
    End Sub

    ''' <summary>
    ''' The asynchronous form has no ByRef parameter; the reason node stays inside the Results array
    ''' handed to the event arguments, at index 1, next to the Boolean.
    ''' </summary>
    Public Overloads Sub IsFarmLicensedAsync(ByVal sFarmID As String, ByVal sContext As String, ByVal userState As Object)
        If (Me.IsFarmLicensedOperationCompleted Is Nothing) Then
            Me.IsFarmLicensedOperationCompleted = AddressOf Me.OnIsFarmLicensedOperationCompleted
        End If
        Me.InvokeAsync("IsFarmLicensed", New Object() {sFarmID, sContext}, Me.IsFarmLicensedOperationCompleted, userState)
    End Sub

    Private Sub OnIsFarmLicensedOperationCompleted(ByVal arg As Object)
        If (Not (Me.IsFarmLicensedCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The whole Results array, including both the Boolean and the reason node, is passed
            ' on unchanged to the event arguments.
            RaiseEvent IsFarmLicensedCompleted(Me, New IsFarmLicensedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/CheckLicencesForFarm", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function CheckLicencesForFarm() As System.Xml.XmlNode
        ' New Object(-1) {} declares an upper bound of -1, which gives a zero-length array. That
        ' matches a remote operation that takes no arguments.
        Dim results() As Object = Me.Invoke("CheckLicencesForFarm", New Object(-1) {})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub CheckLicencesForFarmAsync()
        ' Nothing becomes the userState, so completions of overlapping calls started here cannot
        ' be told apart by state.
        Me.CheckLicencesForFarmAsync(Nothing)
    End Sub

    Public Overloads Sub CheckLicencesForFarmAsync(ByVal userState As Object)
        If (Me.CheckLicencesForFarmOperationCompleted Is Nothing) Then
            Me.CheckLicencesForFarmOperationCompleted = AddressOf Me.OnCheckLicencesForFarmOperationCompleted
        End If
        ' The same zero-length argument array is sent asynchronously; only the operation name and
        ' the cached delegate tell this call apart from the other no-argument operation.
        Me.InvokeAsync("CheckLicencesForFarm", New Object(-1) {}, Me.CheckLicencesForFarmOperationCompleted, userState)
    End Sub

    Private Sub OnCheckLicencesForFarmOperationCompleted(ByVal arg As Object)
        ' With no subscriber the handler returns without building event arguments, so the reply to
        ' this parameterless call is lost unless a handler is attached before the call.
        If (Not (Me.CheckLicencesForFarmCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CheckLicencesForFarmCompleted(Me, New CheckLicencesForFarmCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/DMFCheckAuthentication", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function DMFCheckAuthentication() As String
        ' Takes no arguments and sends an empty array. The result is the string in element 0, or
        ' Nothing when the reply has no such element.
        Dim results() As Object = Me.Invoke("DMFCheckAuthentication", New Object(-1) {})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub DMFCheckAuthenticationAsync()
        Me.DMFCheckAuthenticationAsync(Nothing)
    End Sub

    ''' <summary>
    ''' Uses its own delegate field and event, separate from the other no-argument operation, so
    ''' handlers for the two never see each other's replies.
    ''' </summary>
    Public Overloads Sub DMFCheckAuthenticationAsync(ByVal userState As Object)
        If (Me.DMFCheckAuthenticationOperationCompleted Is Nothing) Then
            Me.DMFCheckAuthenticationOperationCompleted = AddressOf Me.OnDMFCheckAuthenticationOperationCompleted
        End If
        Me.InvokeAsync("DMFCheckAuthentication", New Object(-1) {}, Me.DMFCheckAuthenticationOperationCompleted, userState)
    End Sub

    Private Sub OnDMFCheckAuthenticationOperationCompleted(ByVal arg As Object)
        ' The handler is tied to this operation through the delegate cached when the call started,
        ' so a subscriber to this event only receives replies to DMFCheckAuthentication calls.
        If (Not (Me.DMFCheckAuthenticationCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DMFCheckAuthenticationCompleted(Me, New DMFCheckAuthenticationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidSitesStructured", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetValidSitesStructured(ByVal sThisServer As String) As System.Xml.XmlNode
        ' A single string goes into the request; the structured result returns as one XmlNode
        ' whose shape the caller must parse.
        Dim results() As Object = Me.Invoke("GetValidSitesStructured", New Object() {sThisServer})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetValidSitesStructuredAsync(ByVal sThisServer As String)
        Me.GetValidSitesStructuredAsync(sThisServer, Nothing)
    End Sub

    ''' <summary>
    ''' The same userState object may be reused for a new call only after the previous call with
    ''' that state has completed.
    ''' </summary>
    Public Overloads Sub GetValidSitesStructuredAsync(ByVal sThisServer As String, ByVal userState As Object)
        If (Me.GetValidSitesStructuredOperationCompleted Is Nothing) Then
            Me.GetValidSitesStructuredOperationCompleted = AddressOf Me.OnGetValidSitesStructuredOperationCompleted
        End If
        ' The one-element array has to match the single parameter of the blocking function,
        ' because both paths use the same operation name and metadata.
        Me.InvokeAsync("GetValidSitesStructured", New Object() {sThisServer}, Me.GetValidSitesStructuredOperationCompleted, userState)
    End Sub

    Private Sub OnGetValidSitesStructuredOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetValidSitesStructuredCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetValidSitesStructuredCompleted(Me, New GetValidSitesStructuredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidSitesGUID", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetValidSitesGUID(ByVal sSiteID As String, ByVal sServerURL As String) As System.Xml.XmlNode
        ' sSiteID comes first and sServerURL second. Both are strings, so swapping them compiles
        ' but sends each value under the other element name.
        Dim results() As Object = Me.Invoke("GetValidSitesGUID", New Object() {sSiteID, sServerURL})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetValidSitesGUIDAsync(ByVal sSiteID As String, ByVal sServerURL As String)
        Me.GetValidSitesGUIDAsync(sSiteID, sServerURL, Nothing)
    End Sub

    ''' <summary>
    ''' Shares the pattern of the other overloads but has its own cached delegate, so concurrent
    ''' calls to this and the neighbouring GUID operation complete through separate handlers.
    ''' </summary>
    Public Overloads Sub GetValidSitesGUIDAsync(ByVal sSiteID As String, ByVal sServerURL As String, ByVal userState As Object)
        If (Me.GetValidSitesGUIDOperationCompleted Is Nothing) Then
            Me.GetValidSitesGUIDOperationCompleted = AddressOf Me.OnGetValidSitesGUIDOperationCompleted
        End If
        Me.InvokeAsync("GetValidSitesGUID", New Object() {sSiteID, sServerURL}, Me.GetValidSitesGUIDOperationCompleted, userState)
    End Sub

    Private Sub OnGetValidSitesGUIDOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetValidSitesGUIDCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetValidSitesGUIDCompleted(Me, New GetValidSitesGUIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidSitesGUIDFromCurrentSite", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetValidSitesGUIDFromCurrentSite(ByVal sSiteID As String, ByVal sServerURL As String) As System.Xml.XmlNode
        ' Takes the same two strings in the same order as GetValidSitesGUID. Only the name string
        ' passed to Invoke selects which remote operation runs, so a wrong name here would
        ' silently call the other one.
        Dim results() As Object = Me.Invoke("GetValidSitesGUIDFromCurrentSite", New Object() {sSiteID, sServerURL})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetValidSitesGUIDFromCurrentSiteAsync(ByVal sSiteID As String, ByVal sServerURL As String)
        Me.GetValidSitesGUIDFromCurrentSiteAsync(sSiteID, sServerURL, Nothing)
    End Sub

    Public Overloads Sub GetValidSitesGUIDFromCurrentSiteAsync(ByVal sSiteID As String, ByVal sServerURL As String, ByVal userState As Object)
        If (Me.GetValidSitesGUIDFromCurrentSiteOperationCompleted Is Nothing) Then
            Me.GetValidSitesGUIDFromCurrentSiteOperationCompleted = AddressOf Me.OnGetValidSitesGUIDFromCurrentSiteOperationCompleted
        End If
        ' Argument order sSiteID then sServerURL must stay aligned with the blocking function
        ' above for the wrapped message to carry the right values.
        Me.InvokeAsync("GetValidSitesGUIDFromCurrentSite", New Object() {sSiteID, sServerURL}, Me.GetValidSitesGUIDFromCurrentSiteOperationCompleted, userState)
    End Sub

    Private Sub OnGetValidSitesGUIDFromCurrentSiteOperationCompleted(ByVal arg As Object)
        ' If no handler has been attached yet, an error from this call is never reported to
        ' anyone.
        If (Not (Me.GetValidSitesGUIDFromCurrentSiteCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetValidSitesGUIDFromCurrentSiteCompleted(Me, New GetValidSitesGUIDFromCurrentSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/AdvancedGetDocLibsNFoldersInTree", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function AdvancedGetDocLibsNFoldersInTree(ByVal sSite As String) As System.Xml.XmlNode
        ' The tree variant sends only the site string and returns the whole answer as one XmlNode,
        ' element 0 of the response array.
        Dim results() As Object = Me.Invoke("AdvancedGetDocLibsNFoldersInTree", New Object() {sSite})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub AdvancedGetDocLibsNFoldersInTreeAsync(ByVal sSite As String)
        Me.AdvancedGetDocLibsNFoldersInTreeAsync(sSite, Nothing)
    End Sub

    Public Overloads Sub AdvancedGetDocLibsNFoldersInTreeAsync(ByVal sSite As String, ByVal userState As Object)
        If (Me.AdvancedGetDocLibsNFoldersInTreeOperationCompleted Is Nothing) Then
            Me.AdvancedGetDocLibsNFoldersInTreeOperationCompleted = AddressOf Me.OnAdvancedGetDocLibsNFoldersInTreeOperationCompleted
        End If
        ' The name string and the delegate field must both belong to the tree variant; reusing the
        ' non-tree delegate would raise the wrong Completed event.
        Me.InvokeAsync("AdvancedGetDocLibsNFoldersInTree", New Object() {sSite}, Me.AdvancedGetDocLibsNFoldersInTreeOperationCompleted, userState)
    End Sub

    Private Sub OnAdvancedGetDocLibsNFoldersInTreeOperationCompleted(ByVal arg As Object)
        If (Not (Me.AdvancedGetDocLibsNFoldersInTreeCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AdvancedGetDocLibsNFoldersInTreeCompleted(Me, New AdvancedGetDocLibsNFoldersInTreeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/AdvancedGetDocLibsNFolders", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function AdvancedGetDocLibsNFolders(ByVal sSite As String) As System.Xml.XmlNode
        ' The non-tree variant has an identical signature, so the operation name string is the
        ' only thing that distinguishes the two requests.
        Dim results() As Object = Me.Invoke("AdvancedGetDocLibsNFolders", New Object() {sSite})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub AdvancedGetDocLibsNFoldersAsync(ByVal sSite As String)
        Me.AdvancedGetDocLibsNFoldersAsync(sSite, Nothing)
    End Sub

    ''' <summary>
    ''' userState is returned unchanged in the event arguments, which lets a caller match
    ''' overlapping completions to the sites they asked about.
    ''' </summary>
    Public Overloads Sub AdvancedGetDocLibsNFoldersAsync(ByVal sSite As String, ByVal userState As Object)
        If (Me.AdvancedGetDocLibsNFoldersOperationCompleted Is Nothing) Then
            Me.AdvancedGetDocLibsNFoldersOperationCompleted = AddressOf Me.OnAdvancedGetDocLibsNFoldersOperationCompleted
        End If
        Me.InvokeAsync("AdvancedGetDocLibsNFolders", New Object() {sSite}, Me.AdvancedGetDocLibsNFoldersOperationCompleted, userState)
    End Sub

    Private Sub OnAdvancedGetDocLibsNFoldersOperationCompleted(ByVal arg As Object)
        If (Not (Me.AdvancedGetDocLibsNFoldersCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AdvancedGetDocLibsNFoldersCompleted(Me, New AdvancedGetDocLibsNFoldersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetDocumentLibrariesAndFolders", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetDocumentLibrariesAndFolders(ByVal sSite As String) As System.Xml.XmlNode
        ' Sends one site string; the libraries and folders come back together in a single XmlNode
        ' for the caller to walk.
        Dim results() As Object = Me.Invoke("GetDocumentLibrariesAndFolders", New Object() {sSite})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetDocumentLibrariesAndFoldersAsync(ByVal sSite As String)
        Me.GetDocumentLibrariesAndFoldersAsync(sSite, Nothing)
    End Sub

    ''' <summary>
    ''' A call started before any handler is attached still runs on the server, but its reply is
    ''' discarded when it completes.
    ''' </summary>
    Public Overloads Sub GetDocumentLibrariesAndFoldersAsync(ByVal sSite As String, ByVal userState As Object)
        If (Me.GetDocumentLibrariesAndFoldersOperationCompleted Is Nothing) Then
            Me.GetDocumentLibrariesAndFoldersOperationCompleted = AddressOf Me.OnGetDocumentLibrariesAndFoldersOperationCompleted
        End If
        Me.InvokeAsync("GetDocumentLibrariesAndFolders", New Object() {sSite}, Me.GetDocumentLibrariesAndFoldersOperationCompleted, userState)
    End Sub

    Private Sub OnGetDocumentLibrariesAndFoldersOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetDocumentLibrariesAndFoldersCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetDocumentLibrariesAndFoldersCompleted(Me, New GetDocumentLibrariesAndFoldersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFilesInFolder", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetFilesInFolder(ByVal sSite As String, ByVal sFolderName As String, ByVal sExtension As String) As System.Xml.XmlNode
        ' Three strings go in the fixed order site, folder name, extension, and each is placed in
        ' the wrapped request under its parameter name.
        Dim results() As Object = Me.Invoke("GetFilesInFolder", New Object() {sSite, sFolderName, sExtension})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetFilesInFolderAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sExtension As String)
        Me.GetFilesInFolderAsync(sSite, sFolderName, sExtension, Nothing)
    End Sub

    ''' <summary>
    ''' The four-argument overload is the one all asynchronous calls go through; the three-argument
    ''' overload above supplies Nothing for the state.
    ''' </summary>
    Public Overloads Sub GetFilesInFolderAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sExtension As String, ByVal userState As Object)
        If (Me.GetFilesInFolderOperationCompleted Is Nothing) Then
            Me.GetFilesInFolderOperationCompleted = AddressOf Me.OnGetFilesInFolderOperationCompleted
        End If
        ' The argument array must list the same three values in the same order as the blocking
        ' call, because both serialize against one operation description.
        Me.InvokeAsync("GetFilesInFolder", New Object() {sSite, sFolderName, sExtension}, Me.GetFilesInFolderOperationCompleted, userState)
    End Sub

    Private Sub OnGetFilesInFolderOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetFilesInFolderCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetFilesInFolderCompleted(Me, New GetFilesInFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ContentTypeFields", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function ContentTypeFields(ByVal sSite As String, ByVal sListsName As String, ByVal sContentType As String) As System.Xml.XmlNode
        ' Sends site, list name and content type in that order; element 0 of the reply is the
        ' field description as one XmlNode.
        Dim results() As Object = Me.Invoke("ContentTypeFields", New Object() {sSite, sListsName, sContentType})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub ContentTypeFieldsAsync(ByVal sSite As String, ByVal sListsName As String, ByVal sContentType As String)
        Me.ContentTypeFieldsAsync(sSite, sListsName, sContentType, Nothing)
    End Sub

    ''' <summary>
    ''' The delegate is cached per operation rather than per call, so the userState, not the
    ''' delegate, is what tells simultaneous requests apart.
    ''' </summary>
    Public Overloads Sub ContentTypeFieldsAsync(ByVal sSite As String, ByVal sListsName As String, ByVal sContentType As String, ByVal userState As Object)
        If (Me.ContentTypeFieldsOperationCompleted Is Nothing) Then
            Me.ContentTypeFieldsOperationCompleted = AddressOf Me.OnContentTypeFieldsOperationCompleted
        End If
        Me.InvokeAsync("ContentTypeFields", New Object() {sSite, sListsName, sContentType}, Me.ContentTypeFieldsOperationCompleted, userState)
    End Sub

    Private Sub OnContentTypeFieldsOperationCompleted(ByVal arg As Object)
        If (Not (Me.ContentTypeFieldsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent ContentTypeFieldsCompleted(Me, New ContentTypeFieldsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetContentTypesForFolder", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetContentTypesForFolder(ByVal sSite As String, ByVal sListsName As String, ByVal sFolderGUID As String) As System.Xml.XmlNode
        ' Identifies the folder by sFolderGUID, passed as a string, third after site and list
        ' name.
        Dim results() As Object = Me.Invoke("GetContentTypesForFolder", New Object() {sSite, sListsName, sFolderGUID})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetContentTypesForFolderAsync(ByVal sSite As String, ByVal sListsName As String, ByVal sFolderGUID As String)
        Me.GetContentTypesForFolderAsync(sSite, sListsName, sFolderGUID, Nothing)
    End Sub

    ''' <summary>
    ''' Errors raised during the asynchronous request reach the caller only through the Error
    ''' property in the event arguments, never as an exception from this method.
    ''' </summary>
    Public Overloads Sub GetContentTypesForFolderAsync(ByVal sSite As String, ByVal sListsName As String, ByVal sFolderGUID As String, ByVal userState As Object)
        If (Me.GetContentTypesForFolderOperationCompleted Is Nothing) Then
            Me.GetContentTypesForFolderOperationCompleted = AddressOf Me.OnGetContentTypesForFolderOperationCompleted
        End If
        Me.InvokeAsync("GetContentTypesForFolder", New Object() {sSite, sListsName, sFolderGUID}, Me.GetContentTypesForFolderOperationCompleted, userState)
    End Sub

    Private Sub OnGetContentTypesForFolderOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetContentTypesForFolderCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetContentTypesForFolderCompleted(Me, New GetContentTypesForFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetContentTypes", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetContentTypes(ByVal sSite As String, ByVal sListsName As String) As System.Xml.XmlNode
        ' Differs from GetContentTypesByUrl only in the operation name and the element name of the
        ' second argument: a list name here, a list URL there.
        Dim results() As Object = Me.Invoke("GetContentTypes", New Object() {sSite, sListsName})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetContentTypesAsync(ByVal sSite As String, ByVal sListsName As String)
        Me.GetContentTypesAsync(sSite, sListsName, Nothing)
    End Sub

    Public Overloads Sub GetContentTypesAsync(ByVal sSite As String, ByVal sListsName As String, ByVal userState As Object)
        If (Me.GetContentTypesOperationCompleted Is Nothing) Then
            Me.GetContentTypesOperationCompleted = AddressOf Me.OnGetContentTypesOperationCompleted
        End If
        ' Two arguments, site then list name, are passed to InvokeAsync in the same order as the
        ' blocking function uses.
        Me.InvokeAsync("GetContentTypes", New Object() {sSite, sListsName}, Me.GetContentTypesOperationCompleted, userState)
    End Sub

    Private Sub OnGetContentTypesOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetContentTypesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetContentTypesCompleted(Me, New GetContentTypesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetContentTypesByUrl", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function GetContentTypesByUrl(ByVal sSite As String, ByVal sListsUrl As String) As System.Xml.XmlNode
        ' The second string is sent under the element name sListsUrl. Passing a list name here
        ' sends it as a URL without any compile-time error, because both parameters are plain
        ' strings.
        Dim results() As Object = Me.Invoke("GetContentTypesByUrl", New Object() {sSite, sListsUrl})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    Public Overloads Sub GetContentTypesByUrlAsync(ByVal sSite As String, ByVal sListsUrl As String)
        Me.GetContentTypesByUrlAsync(sSite, sListsUrl, Nothing)
    End Sub

    ''' <summary>
    ''' Follows the same lazy delegate setup as every other operation; the delegate is assigned once
    ''' and never cleared afterwards.
    ''' </summary>
    Public Overloads Sub GetContentTypesByUrlAsync(ByVal sSite As String, ByVal sListsUrl As String, ByVal userState As Object)
        If (Me.GetContentTypesByUrlOperationCompleted Is Nothing) Then
            Me.GetContentTypesByUrlOperationCompleted = AddressOf Me.OnGetContentTypesByUrlOperationCompleted
        End If
        ' Completion is reported only through GetContentTypesByUrlCompleted, which has its own
        ' event arguments type and its own handler.
        Me.InvokeAsync("GetContentTypesByUrl", New Object() {sSite, sListsUrl}, Me.GetContentTypesByUrlOperationCompleted, userState)
    End Sub

    Private Sub OnGetContentTypesByUrlOperationCompleted(ByVal arg As Object)
        ' Builds the event arguments only when a subscriber exists, as every handler here does, so
        ' a missing subscription silently drops both results and errors.
        If (Not (Me.GetContentTypesByUrlCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Cancelled is True when the call was stopped through CancelAsync with its userState;
            ' handlers should check it before reading results.
            RaiseEvent GetContentTypesByUrlCompleted(Me, New GetContentTypesByUrlCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

End Class

End Namespace
