' A SOAP client proxy for a remote message service, with one operation for each web method
' (folders, files, users, e-mail lookup, site counts, server config, group lookups). Most
' operations offer a blocking function that calls Invoke and casts the first result, plus async
' overloads that call InvokeAsync. For those calls, a private callback wraps the framework's
' completion data in a typed args object and raises a matching Completed event. The shared state
' is one lazily created completion delegate per operation, reused by every async call. A caller
' must attach a handler to the Completed event before starting the async call, because the
' callback drops the result when nobody is subscribed.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Resources

Imports RallaVik.DMF.ServiceTypes.SharePoint

Imports System.Web
Imports RallaVik.SharePoint.WebServices


Namespace RallaVik.DMF.Service.MOSS

    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol


        '''<remarks/>
        Public Overloads Sub CreateInnerFolderAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderGuid As String, ByVal sFolderName As String, ByVal userState As Object)
            ' The completion delegate is built only on the first async call and cached in the
            ' field, so later and overlapping calls all share one callback instance.
            If (Me.CreateInnerFolderOperationCompleted Is Nothing) Then
                ' AddressOf binds to this instance, so every CreateInnerFolder completion made
                ' through this proxy is routed back to the handler on this same object.
                Me.CreateInnerFolderOperationCompleted = AddressOf Me.OnCreateInnerFolderOperationCompleted
            End If
            ' InvokeAsync returns at once. It finds the SOAP metadata by the name
            ' "CreateInnerFolder", so that string must match an attributed method of that name on
            ' this class. The five values are serialized by position, so the array order must
            ' match that method's parameters. userState comes back unchanged in the event args,
            ' and it can be given to CancelAsync.
            Me.InvokeAsync("CreateInnerFolder", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderGuid, sFolderName}, Me.CreateInnerFolderOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Called by the framework when a CreateInnerFolder call finishes, succeeds, fails or is
        ''' cancelled. The call goes through the AsyncOperation that InvokeAsync created, so it runs
        ''' in the caller's synchronization context.
        ''' </summary>
        Private Sub OnCreateInnerFolderOperationCompleted(ByVal arg As Object)
            ' CreateInnerFolderCompletedEvent is the hidden delegate field that VB generates for
            ' the CreateInnerFolderCompleted event. It is Nothing when no handler is attached, and
            ' in that case the outcome, including any error, is discarded.
            If (Not (Me.CreateInnerFolderCompletedEvent) Is Nothing) Then
                ' This cast succeeds because InvokeAsync always hands its callback an
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A fault or transport failure arrives in Error instead of being thrown here, so
                ' handlers must check Error and Cancelled before using Results.
                RaiseEvent CreateInnerFolderCompleted(Me, New CreateInnerFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildrenOfCurrentWebWithUserID", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetChildrenOfCurrentWebWithUserID(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sUserID As String) As System.Xml.XmlNode
            ' Invoke blocks until the reply is parsed and throws on a SOAP fault or HTTP failure.
            ' results(0) holds the return value, and this method has no out parameters after it.
            Dim results() As Object = Me.Invoke("GetChildrenOfCurrentWebWithUserID", New Object() {sSiteID, sWebID, sServerURL, sUserID})
            ' The reply element comes back as an untyped XmlNode, so callers walk its children
            ' themselves; no mapping to objects happens here.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Overloads Sub GetChildrenOfCurrentWebWithUserIDAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sUserID As String)
            ' With Nothing as userState, handlers get Nothing in UserState and cannot use it to
            ' tell concurrent GetChildrenOfCurrentWebWithUserID calls apart.
            Me.GetChildrenOfCurrentWebWithUserIDAsync(sSiteID, sWebID, sServerURL, sUserID, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetChildrenOfCurrentWebWithUserIDAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sUserID As String, ByVal userState As Object)
            ' The same lazy creation as the other operations, kept in a field of its own so each
            ' operation's completions go only to its own handler.
            If (Me.GetChildrenOfCurrentWebWithUserIDOperationCompleted Is Nothing) Then
                ' This delegate is assigned once per proxy instance and never cleared.
                Me.GetChildrenOfCurrentWebWithUserIDOperationCompleted = AddressOf Me.OnGetChildrenOfCurrentWebWithUserIDOperationCompleted
            End If
            ' The order is site ID, web ID, server URL, then user ID, matching the blocking
            ' method. All four are strings, so a swapped pair would still serialize without
            ' complaint.
            Me.InvokeAsync("GetChildrenOfCurrentWebWithUserID", New Object() {sSiteID, sWebID, sServerURL, sUserID}, Me.GetChildrenOfCurrentWebWithUserIDOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetChildrenOfCurrentWebWithUserID. It does the work only when
        ''' the event has a subscriber.
        ''' </summary>
        Private Sub OnGetChildrenOfCurrentWebWithUserIDOperationCompleted(ByVal arg As Object)
            ' The check reads the compiler-generated backing field of
            ' GetChildrenOfCurrentWebWithUserIDCompleted. Testing for Nothing avoids building args
            ' that no one would read.
            If (Not (Me.GetChildrenOfCurrentWebWithUserIDCompletedEvent) Is Nothing) Then
                ' The framework's args carry Results, Error, Cancelled and UserState, and the next
                ' line copies all four into the typed args.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The XmlNode result stays inside Results, and the typed args object gives
                ' handlers access to it.
                RaiseEvent GetChildrenOfCurrentWebWithUserIDCompleted(Me, New GetChildrenOfCurrentWebWithUserIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ImportFile", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ImportFile(ByVal sWebURL As String, ByVal sListName As String, ByVal sPath As String, ByVal sFileName As String) As Boolean
            ' The server gets web URL, list name, path and file name in that order.
            Dim results() As Object = Me.Invoke("ImportFile", New Object() {sWebURL, sListName, sPath, sFileName})
            ' The first element is unboxed to Boolean. CType turns a Nothing element into False,
            ' so an absent value reads the same as a returned False.
            Return CType(results(0), Boolean)
        End Function

        '''<remarks/>
        Public Overloads Sub ImportFileAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sPath As String, ByVal sFileName As String)
            ' Forwards to the five-argument overload with no userState.
            Me.ImportFileAsync(sWebURL, sListName, sPath, sFileName, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub ImportFileAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sPath As String, ByVal sFileName As String, ByVal userState As Object)
            ' The ImportFile completion delegate is created lazily, once per proxy.
            If (Me.ImportFileOperationCompleted Is Nothing) Then
                Me.ImportFileOperationCompleted = AddressOf Me.OnImportFileOperationCompleted
            End If
            ' The arguments must match the blocking ImportFile in count and order, because
            ' InvokeAsync serializes them by position using that method's metadata.
            Me.InvokeAsync("ImportFile", New Object() {sWebURL, sListName, sPath, sFileName}, Me.ImportFileOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for ImportFile, run in the caller's context like the other
        ''' callbacks.
        ''' </summary>
        Private Sub OnImportFileOperationCompleted(ByVal arg As Object)
            ' If no handler is attached to ImportFileCompleted, a failed import is not reported
            ' anywhere.
            If (Not (Me.ImportFileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean outcome travels inside Results, and Error carries any fault.
                RaiseEvent ImportFileCompleted(Me, New ImportFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ExportFile", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ExportFile(ByVal sWebURL As String, ByVal sListName As String) As String
            ' Only the web URL and the list name are sent; the request names no file.
            Dim results() As Object = Me.Invoke("ExportFile", New Object() {sWebURL, sListName})
            ' CType of a Nothing element to String gives Nothing, so a missing return value
            ' reaches the caller as Nothing and not as an empty string.
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub ExportFileAsync(ByVal sWebURL As String, ByVal sListName As String)
            ' Forwards to the overload that takes a userState, passing Nothing.
            Me.ExportFileAsync(sWebURL, sListName, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub ExportFileAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal userState As Object)
            ' Cached for the life of the proxy, like the other operation delegates.
            If (Me.ExportFileOperationCompleted Is Nothing) Then
                Me.ExportFileOperationCompleted = AddressOf Me.OnExportFileOperationCompleted
            End If
            ' The two-element array mirrors ExportFile's parameters by position.
            Me.InvokeAsync("ExportFile", New Object() {sWebURL, sListName}, Me.ExportFileOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Receives the framework's completion data for ExportFile.
        ''' </summary>
        Private Sub OnExportFileOperationCompleted(ByVal arg As Object)
            ' Does nothing unless ExportFileCompleted has at least one handler.
            If (Not (Me.ExportFileCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string result is carried in Results, the same result the blocking ExportFile
                ' returns.
                RaiseEvent ExportFileCompleted(Me, New ExportFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/MoveFileWithVersions", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function MoveFileWithVersions(ByVal sSourceWebURL As String, ByVal sDestinationWebURL As String, ByVal srcDocLib As String, ByVal destDocLib As String, ByVal sFileURL As String) As Boolean
            ' Five strings are sent in a fixed order: source web URL, destination web URL, source
            ' library, destination library, file URL. Swapping source and destination would still
            ' serialize.
            Dim results() As Object = Me.Invoke("MoveFileWithVersions", New Object() {sSourceWebURL, sDestinationWebURL, srcDocLib, destDocLib, sFileURL})
            ' A Nothing element converts to False here as well.
            Return CType(results(0), Boolean)
        End Function

        '''<remarks/>
        Public Overloads Sub MoveFileWithVersionsAsync(ByVal sSourceWebURL As String, ByVal sDestinationWebURL As String, ByVal srcDocLib As String, ByVal destDocLib As String, ByVal sFileURL As String)
            ' Forwards with Nothing as userState.
            Me.MoveFileWithVersionsAsync(sSourceWebURL, sDestinationWebURL, srcDocLib, destDocLib, sFileURL, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub MoveFileWithVersionsAsync(ByVal sSourceWebURL As String, ByVal sDestinationWebURL As String, ByVal srcDocLib As String, ByVal destDocLib As String, ByVal sFileURL As String, ByVal userState As Object)
            ' Lazy, one-time creation of the MoveFileWithVersions completion delegate.
            If (Me.MoveFileWithVersionsOperationCompleted Is Nothing) Then
                Me.MoveFileWithVersionsOperationCompleted = AddressOf Me.OnMoveFileWithVersionsOperationCompleted
            End If
            ' The array order must stay in step with the parameters of the blocking
            ' MoveFileWithVersions.
            Me.InvokeAsync("MoveFileWithVersions", New Object() {sSourceWebURL, sDestinationWebURL, srcDocLib, destDocLib, sFileURL}, Me.MoveFileWithVersionsOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for MoveFileWithVersions.
        ''' </summary>
        Private Sub OnMoveFileWithVersionsOperationCompleted(ByVal arg As Object)
            ' This checks the hidden backing field of MoveFileWithVersionsCompleted.
            If (Not (Me.MoveFileWithVersionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Cancelled is true only when the call was cancelled through CancelAsync with its
                ' userState.
                RaiseEvent MoveFileWithVersionsCompleted(Me, New MoveFileWithVersionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetEmailFromExchange", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetEmailFromExchange(ByVal sUserName As String) As String
            ' Sends a single user name and returns the reply string unchanged.
            Dim results() As Object = Me.Invoke("GetEmailFromExchange", New Object() {sUserName})
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetEmailFromExchangeAsync(ByVal sUserName As String)
            ' Calls the userState overload with Nothing.
            Me.GetEmailFromExchangeAsync(sUserName, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetEmailFromExchangeAsync(ByVal sUserName As String, ByVal userState As Object)
            ' The GetEmailFromExchange completion delegate is created on first use.
            If (Me.GetEmailFromExchangeOperationCompleted Is Nothing) Then
                Me.GetEmailFromExchangeOperationCompleted = AddressOf Me.OnGetEmailFromExchangeOperationCompleted
            End If
            ' A single-element argument array matches the one parameter of the blocking method.
            Me.InvokeAsync("GetEmailFromExchange", New Object() {sUserName}, Me.GetEmailFromExchangeOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetEmailFromExchange.
        ''' </summary>
        Private Sub OnGetEmailFromExchangeOperationCompleted(ByVal arg As Object)
            ' The callback is skipped when GetEmailFromExchangeCompleted has no subscribers.
            If (Not (Me.GetEmailFromExchangeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string result goes to handlers through Results.
                RaiseEvent GetEmailFromExchangeCompleted(Me, New GetEmailFromExchangeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetEmailFromExchangeWithDomain", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetEmailFromExchangeWithDomain(ByVal sUserName As String, ByVal sLDAPPath As String) As String
            ' The LDAP path is passed through as a plain string, with no checking on this side.
            Dim results() As Object = Me.Invoke("GetEmailFromExchangeWithDomain", New Object() {sUserName, sLDAPPath})
            ' Here too, a Nothing element comes back as Nothing.
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetEmailFromExchangeWithDomainAsync(ByVal sUserName As String, ByVal sLDAPPath As String)
            ' Forwards with Nothing as userState.
            Me.GetEmailFromExchangeWithDomainAsync(sUserName, sLDAPPath, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetEmailFromExchangeWithDomainAsync(ByVal sUserName As String, ByVal sLDAPPath As String, ByVal userState As Object)
            ' Separate from the GetEmailFromExchange delegate, so completions of the two lookups
            ' never cross.
            If (Me.GetEmailFromExchangeWithDomainOperationCompleted Is Nothing) Then
                Me.GetEmailFromExchangeWithDomainOperationCompleted = AddressOf Me.OnGetEmailFromExchangeWithDomainOperationCompleted
            End If
            ' The user name comes first and the LDAP path second, matching the blocking method.
            Me.InvokeAsync("GetEmailFromExchangeWithDomain", New Object() {sUserName, sLDAPPath}, Me.GetEmailFromExchangeWithDomainOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetEmailFromExchangeWithDomain.
        ''' </summary>
        Private Sub OnGetEmailFromExchangeWithDomainOperationCompleted(ByVal arg As Object)
            ' This checks the backing field of GetEmailFromExchangeWithDomainCompleted for
            ' Nothing.
            If (Not (Me.GetEmailFromExchangeWithDomainCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are forwarded so handlers can tell a failed lookup from an
                ' empty reply.
                RaiseEvent GetEmailFromExchangeWithDomainCompleted(Me, New GetEmailFromExchangeWithDomainCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsCount", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetSiteCollectionsCount(ByVal sServerURL As String) As String
            ' Only the server URL is sent.
            Dim results() As Object = Me.Invoke("GetSiteCollectionsCount", New Object() {sServerURL})
            ' The return type is String, not a number, so callers that need a count must parse it,
            ' for example with Integer.TryParse, and handle text that does not parse.
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetSiteCollectionsCountAsync(ByVal sServerURL As String)
            ' Forwards with Nothing as userState.
            Me.GetSiteCollectionsCountAsync(sServerURL, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetSiteCollectionsCountAsync(ByVal sServerURL As String, ByVal userState As Object)
            ' The GetSiteCollectionsCount completion delegate is created on first use.
            If (Me.GetSiteCollectionsCountOperationCompleted Is Nothing) Then
                Me.GetSiteCollectionsCountOperationCompleted = AddressOf Me.OnGetSiteCollectionsCountOperationCompleted
            End If
            ' A single-element array matching the blocking method's one parameter.
            Me.InvokeAsync("GetSiteCollectionsCount", New Object() {sServerURL}, Me.GetSiteCollectionsCountOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetSiteCollectionsCount.
        ''' </summary>
        Private Sub OnGetSiteCollectionsCountOperationCompleted(ByVal arg As Object)
            ' This tests the compiler-generated field of GetSiteCollectionsCountCompleted.
            If (Not (Me.GetSiteCollectionsCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The string result reaches handlers through Results, unparsed.
                RaiseEvent GetSiteCollectionsCountCompleted(Me, New GetSiteCollectionsCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetUserForContext", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetUserForContext() As String
            ' New Object(-1) {} has an upper bound of -1, so it holds zero elements and the
            ' wrapped request element carries no parameters.
            Dim results() As Object = Me.Invoke("GetUserForContext", New Object(-1) {})
            ' The reply string is returned as the service sent it.
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetUserForContextAsync()
            ' Forwards with Nothing as userState.
            Me.GetUserForContextAsync(Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetUserForContextAsync(ByVal userState As Object)
            ' The GetUserForContext completion delegate is created lazily.
            If (Me.GetUserForContextOperationCompleted Is Nothing) Then
                Me.GetUserForContextOperationCompleted = AddressOf Me.OnGetUserForContextOperationCompleted
            End If
            ' This is also a zero-length argument array. Passing Nothing instead of an empty array
            ' is not what the blocking method does.
            Me.InvokeAsync("GetUserForContext", New Object(-1) {}, Me.GetUserForContextOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetUserForContext.
        ''' </summary>
        Private Sub OnGetUserForContextOperationCompleted(ByVal arg As Object)
            ' Skipped when GetUserForContextCompleted has no handler.
            If (Not (Me.GetUserForContextCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results carries the string the blocking method would have returned.
                RaiseEvent GetUserForContextCompleted(Me, New GetUserForContextCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetCustomSearchPage", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetCustomSearchPage() As String
            ' Takes no parameters, so an empty array is sent.
            Dim results() As Object = Me.Invoke("GetCustomSearchPage", New Object(-1) {})
            ' A missing element gives Nothing.
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetCustomSearchPageAsync()
            ' Forwards with Nothing as userState.
            Me.GetCustomSearchPageAsync(Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetCustomSearchPageAsync(ByVal userState As Object)
            ' The GetCustomSearchPage completion delegate is created on first use.
            If (Me.GetCustomSearchPageOperationCompleted Is Nothing) Then
                Me.GetCustomSearchPageOperationCompleted = AddressOf Me.OnGetCustomSearchPageOperationCompleted
            End If
            ' Sends the same empty argument list as the blocking call.
            Me.InvokeAsync("GetCustomSearchPage", New Object(-1) {}, Me.GetCustomSearchPageOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetCustomSearchPage.
        ''' </summary>
        Private Sub OnGetCustomSearchPageOperationCompleted(ByVal arg As Object)
            ' This checks the backing field of GetCustomSearchPageCompleted.
            If (Not (Me.GetCustomSearchPageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args take all four values from the framework's args.
                RaiseEvent GetCustomSearchPageCompleted(Me, New GetCustomSearchPageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/UploadFileCompressed", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function UploadFileCompressed(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal CompressedFileData() As Byte, ByVal sListName As String, ByVal xmlPropertyUpdates As System.Xml.XmlNode, ByVal sFolderGuid As String, ByVal sFileURL As String) As System.Xml.XmlNode
            ' The XmlElementAttribute on CompressedFileData makes the serializer send it as base64
            ' text, so every 3 bytes become 4 characters and a 300-byte array becomes 400
            ' characters. xmlPropertyUpdates is embedded as literal XML in the request.
            Dim results() As Object = Me.Invoke("UploadFileCompressed", New Object() {CompressedFileData, sListName, xmlPropertyUpdates, sFolderGuid, sFileURL})
            ' The reply is an untyped XmlNode that callers must inspect themselves.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Overloads Sub UploadFileCompressedAsync(ByVal CompressedFileData() As Byte, ByVal sListName As String, ByVal xmlPropertyUpdates As System.Xml.XmlNode, ByVal sFolderGuid As String, ByVal sFileURL As String)
            ' Forwards all five arguments with Nothing as userState.
            Me.UploadFileCompressedAsync(CompressedFileData, sListName, xmlPropertyUpdates, sFolderGuid, sFileURL, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub UploadFileCompressedAsync(ByVal CompressedFileData() As Byte, ByVal sListName As String, ByVal xmlPropertyUpdates As System.Xml.XmlNode, ByVal sFolderGuid As String, ByVal sFileURL As String, ByVal userState As Object)
            ' The UploadFileCompressed completion delegate is created once and reused.
            If (Me.UploadFileCompressedOperationCompleted Is Nothing) Then
                Me.UploadFileCompressedOperationCompleted = AddressOf Me.OnUploadFileCompressedOperationCompleted
            End If
            ' This overload has no base64 attribute of its own. InvokeAsync looks up the metadata
            ' of UploadFileCompressed by name, so the attribute on the blocking method controls
            ' the encoding for both paths.
            Me.InvokeAsync("UploadFileCompressed", New Object() {CompressedFileData, sListName, xmlPropertyUpdates, sFolderGuid, sFileURL}, Me.UploadFileCompressedOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for UploadFileCompressed.
        ''' </summary>
        Private Sub OnUploadFileCompressedOperationCompleted(ByVal arg As Object)
            ' If UploadFileCompressedCompleted has no handler, the upload's outcome is dropped.
            If (Not (Me.UploadFileCompressedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The reply XmlNode is forwarded inside Results.
                RaiseEvent UploadFileCompressedCompleted(Me, New UploadFileCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetServerConfig", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetServerConfig() As System.Xml.XmlNode
            ' Takes no parameters and sends an empty argument array.
            Dim results() As Object = Me.Invoke("GetServerConfig", New Object(-1) {})
            ' The reply comes back as raw XML.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Overloads Sub GetServerConfigAsync()
            ' Forwards with Nothing as userState.
            Me.GetServerConfigAsync(Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetServerConfigAsync(ByVal userState As Object)
            ' The GetServerConfig completion delegate is created lazily.
            If (Me.GetServerConfigOperationCompleted Is Nothing) Then
                Me.GetServerConfigOperationCompleted = AddressOf Me.OnGetServerConfigOperationCompleted
            End If
            ' The empty argument array matches the blocking method.
            Me.InvokeAsync("GetServerConfig", New Object(-1) {}, Me.GetServerConfigOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetServerConfig.
        ''' </summary>
        Private Sub OnGetServerConfigOperationCompleted(ByVal arg As Object)
            ' This tests the backing field of GetServerConfigCompleted.
            If (Not (Me.GetServerConfigCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The XmlNode reply is carried in Results.
                RaiseEvent GetServerConfigCompleted(Me, New GetServerConfigCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/UserHasGroupViewRightsForPeopleField", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function UserHasGroupViewRightsForPeopleField(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldGUID As String) As Boolean
            ' Sends the web URL, list name and field GUID as strings. The GUID is not parsed or
            ' validated on this side.
            Dim results() As Object = Me.Invoke("UserHasGroupViewRightsForPeopleField", New Object() {sWebURL, sListName, sFieldGUID})
            ' As with the other Boolean calls, a Nothing element reads as False.
            Return CType(results(0), Boolean)
        End Function

        '''<remarks/>
        Public Overloads Sub UserHasGroupViewRightsForPeopleFieldAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldGUID As String)
            ' Forwards with Nothing as userState.
            Me.UserHasGroupViewRightsForPeopleFieldAsync(sWebURL, sListName, sFieldGUID, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub UserHasGroupViewRightsForPeopleFieldAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldGUID As String, ByVal userState As Object)
            ' The UserHasGroupViewRightsForPeopleField completion delegate is created on first
            ' use.
            If (Me.UserHasGroupViewRightsForPeopleFieldOperationCompleted Is Nothing) Then
                Me.UserHasGroupViewRightsForPeopleFieldOperationCompleted = AddressOf Me.OnUserHasGroupViewRightsForPeopleFieldOperationCompleted
            End If
            ' The three values keep the order of the blocking method's parameters.
            Me.InvokeAsync("UserHasGroupViewRightsForPeopleField", New Object() {sWebURL, sListName, sFieldGUID}, Me.UserHasGroupViewRightsForPeopleFieldOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for UserHasGroupViewRightsForPeopleField.
        ''' </summary>
        Private Sub OnUserHasGroupViewRightsForPeopleFieldOperationCompleted(ByVal arg As Object)
            ' Skipped unless UserHasGroupViewRightsForPeopleFieldCompleted has a subscriber.
            If (Not (Me.UserHasGroupViewRightsForPeopleFieldCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers should check Error before trusting the Boolean result.
                RaiseEvent UserHasGroupViewRightsForPeopleFieldCompleted(Me, New UserHasGroupViewRightsForPeopleFieldCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/FindUsersByGroupName", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function FindUsersByGroupName(ByVal sWebURL As String, ByVal sGroup As String, ByVal sFilter As String) As System.Xml.XmlNode
            ' Sends the web URL, group name and filter. The filter is passed through as given.
            Dim results() As Object = Me.Invoke("FindUsersByGroupName", New Object() {sWebURL, sGroup, sFilter})
            ' The matching users come back as an untyped XmlNode.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Overloads Sub FindUsersByGroupNameAsync(ByVal sWebURL As String, ByVal sGroup As String, ByVal sFilter As String)
            ' Forwards with Nothing as userState.
            Me.FindUsersByGroupNameAsync(sWebURL, sGroup, sFilter, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub FindUsersByGroupNameAsync(ByVal sWebURL As String, ByVal sGroup As String, ByVal sFilter As String, ByVal userState As Object)
            ' The FindUsersByGroupName completion delegate is created lazily.
            If (Me.FindUsersByGroupNameOperationCompleted Is Nothing) Then
                Me.FindUsersByGroupNameOperationCompleted = AddressOf Me.OnFindUsersByGroupNameOperationCompleted
            End If
            ' The argument order must match the blocking FindUsersByGroupName.
            Me.InvokeAsync("FindUsersByGroupName", New Object() {sWebURL, sGroup, sFilter}, Me.FindUsersByGroupNameOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for FindUsersByGroupName.
        ''' </summary>
        Private Sub OnFindUsersByGroupNameOperationCompleted(ByVal arg As Object)
            ' This checks the backing field of FindUsersByGroupNameCompleted.
            If (Not (Me.FindUsersByGroupNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The XmlNode result is carried in Results.
                RaiseEvent FindUsersByGroupNameCompleted(Me, New FindUsersByGroupNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/FindUsersByGroupID", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function FindUsersByGroupID(ByVal sWebURL As String, ByVal sGroupID As String, ByVal sFilter As String) As System.Xml.XmlNode
            ' Same shape as FindUsersByGroupName, except that the second argument is a group ID
            ' sent as a string.
            Dim results() As Object = Me.Invoke("FindUsersByGroupID", New Object() {sWebURL, sGroupID, sFilter})
            ' Returns the reply node without interpreting it.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Overloads Sub FindUsersByGroupIDAsync(ByVal sWebURL As String, ByVal sGroupID As String, ByVal sFilter As String)
            ' Forwards with Nothing as userState.
            Me.FindUsersByGroupIDAsync(sWebURL, sGroupID, sFilter, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub FindUsersByGroupIDAsync(ByVal sWebURL As String, ByVal sGroupID As String, ByVal sFilter As String, ByVal userState As Object)
            ' This field is kept apart from the by-name lookup's field, so each lookup raises only
            ' its own event.
            If (Me.FindUsersByGroupIDOperationCompleted Is Nothing) Then
                Me.FindUsersByGroupIDOperationCompleted = AddressOf Me.OnFindUsersByGroupIDOperationCompleted
            End If
            ' The three-element array mirrors the blocking method's parameters by position.
            Me.InvokeAsync("FindUsersByGroupID", New Object() {sWebURL, sGroupID, sFilter}, Me.FindUsersByGroupIDOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for FindUsersByGroupID.
        ''' </summary>
        Private Sub OnFindUsersByGroupIDOperationCompleted(ByVal arg As Object)
            ' If FindUsersByGroupIDCompleted has no handler, nothing is raised.
            If (Not (Me.FindUsersByGroupIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass unchanged into the typed args.
                RaiseEvent FindUsersByGroupIDCompleted(Me, New FindUsersByGroupIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

    End Class


End Namespace
