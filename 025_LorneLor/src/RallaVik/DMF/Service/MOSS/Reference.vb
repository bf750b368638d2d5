' Acts as a SOAP client for a document message service: each operation has a blocking method that
' returns a typed result and a pair of Async methods that start the same request and report back
' through a Completed event. In the blocking path, the public method passes its own name and an
' argument array to Invoke, then casts element 0 of the returned array. In the async path, the
' overload without userState forwards Nothing to the full overload, which creates its callback
' delegate on first use, caches it in a per-operation field, and calls InvokeAsync. When the
' response arrives, that callback unwraps the InvokeCompletedEventArgs and raises the operation's
' event with typed args that carry the result, the error, the cancelled flag and the caller's
' userState. The file also holds a localhost port check for a service URL and an event-args type
' whose Result rethrows failures before it returns the XML result.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace RallaVik.DMF.Service.MOSS
    
    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion relay for EnsureUser. It receives the object that InvokeAsync hands to its
        ''' callback and republishes it as a typed event, so subscribers read a strongly typed
        ''' result instead of an object array. Every On...OperationCompleted method below has this
        ''' same shape.
        ''' </summary>
        Private Sub OnEnsureUserOperationCompleted(ByVal arg As Object)
            ' EnsureUserCompletedEvent is the hidden delegate field that Visual Basic creates
            ' behind the EnsureUserCompleted event. Testing it for Nothing skips building the args
            ' object when nobody has subscribed. RaiseEvent on an empty event would do nothing
            ' anyway, so this check only saves the allocation.
            If (Not (Me.EnsureUserCompletedEvent) Is Nothing) Then
                ' The cast assumes that the argument is the InvokeCompletedEventArgs that
                ' InvokeAsync supplies. Wiring this method as the callback for anything else would
                ' throw InvalidCastException here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' All four values are copied unchanged. The Error and Cancelled values travel with
                ' Results so that the receiver can tell whether the result may be read.
                RaiseEvent EnsureUserCompleted(Me, New EnsureUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/IsMOSS", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsMOSS() As Boolean
            ' Invoke blocks the calling thread for the whole HTTP round trip. The string must
            ' equal this method's own name, because Invoke finds the SOAP metadata on the method
            ' with that name; renaming one without the other breaks the call. New Object(-1) {} is
            ' a zero-length array, since -1 is its upper bound, so no parameters are sent.
            Dim results() As Object = Me.Invoke("IsMOSS", New Object(-1) {})
            ' Element 0 of the returned array holds the operation's return value. If it were
            ' Nothing, CType would turn it into False rather than throw, so callers cannot tell an
            ' absent value from a real False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub IsMOSSAsync()
            ' Passing Nothing gives this call no token of its own. Neither CancelAsync nor an
            ' event handler can then single it out from other pending calls.
            Me.IsMOSSAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub IsMOSSAsync(ByVal userState As Object)
            ' The callback delegate is created only on first use and then cached, so every later
            ' IsMOSS call on this instance reuses the same SendOrPostCallback. Without the
            ' assignment, InvokeAsync would get no delegate and no completion would ever be
            ' reported.
            If (Me.IsMOSSOperationCompleted Is Nothing) Then
                Me.IsMOSSOperationCompleted = AddressOf Me.OnIsMOSSOperationCompleted
            End If
            ' InvokeAsync returns at once. When the response arrives, the cached callback runs
            ' OnIsMOSSOperationCompleted, and userState reaches the event's UserState unchanged.
            Me.InvokeAsync("IsMOSS", New Object(-1) {}, Me.IsMOSSOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Relays the IsMOSS completion. Handlers must check Error and Cancelled before they use
        ''' the Boolean result.
        ''' </summary>
        Private Sub OnIsMOSSOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsMOSSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsMOSSCompleted(Me, New IsMOSSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetDocumentPreviewPaged", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDocumentPreviewPaged(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal nPage As Integer) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The values in this array must follow the method's parameter order, because Invoke
            ' pairs them with the parameters by position. With wrapped literal SOAP, the names
            ' sSite, sFolderName, sFileLeaf and nPage become the XML element names in the request,
            ' so renaming a parameter changes what the server receives.
            Dim results() As Object = Me.Invoke("GetDocumentPreviewPaged", New Object() {sSite, sFolderName, sFileLeaf, nPage})
            ' The base64Binary element in the response is decoded by the XML serializer, so
            ' results(0) is already a Byte array. A nil element leaves Nothing, which callers
            ' should check before they read the length.
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetDocumentPreviewPagedAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal nPage As Integer)
            ' Forwards all four values and a Nothing userState to the full overload.
            Me.GetDocumentPreviewPagedAsync(sSite, sFolderName, sFileLeaf, nPage, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetDocumentPreviewPagedAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal nPage As Integer, ByVal userState As Object)
            ' Same one-time creation of the cached callback as the other operations. Concurrent
            ' GetDocumentPreviewPaged calls on one instance all share this field.
            If (Me.GetDocumentPreviewPagedOperationCompleted Is Nothing) Then
                Me.GetDocumentPreviewPagedOperationCompleted = AddressOf Me.OnGetDocumentPreviewPagedOperationCompleted
            End If
            ' Sends the same four values in the same order as the blocking call, so both paths
            ' produce an identical request body.
            Me.InvokeAsync("GetDocumentPreviewPaged", New Object() {sSite, sFolderName, sFileLeaf, nPage}, Me.GetDocumentPreviewPagedOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDocumentPreviewPagedOperationCompleted(ByVal arg As Object)
            ' The relay builds its args object only when GetDocumentPreviewPagedCompleted has a
            ' subscriber.
            If (Not (Me.GetDocumentPreviewPagedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDocumentPreviewPagedCompleted(Me, New GetDocumentPreviewPagedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetImagePreview", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetImagePreview(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Sends only the three location strings, with no page number. Element 0 of the reply
            ' is the decoded image bytes.
            Dim results() As Object = Me.Invoke("GetImagePreview", New Object() {sSite, sFolderName, sFileLeaf})
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetImagePreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String)
            ' Forwards the three strings with a Nothing userState.
            Me.GetImagePreviewAsync(sSite, sFolderName, sFileLeaf, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetImagePreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal userState As Object)
            ' The cached delegate routes the response to OnGetImagePreviewOperationCompleted.
            If (Me.GetImagePreviewOperationCompleted Is Nothing) Then
                Me.GetImagePreviewOperationCompleted = AddressOf Me.OnGetImagePreviewOperationCompleted
            End If
            ' Sends the same argument array as the blocking GetImagePreview. The SOAP action set
            ' on that method also applies to this request.
            Me.InvokeAsync("GetImagePreview", New Object() {sSite, sFolderName, sFileLeaf}, Me.GetImagePreviewOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetImagePreviewOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetImagePreviewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers must check Error and Cancelled before they read the image bytes.
                RaiseEvent GetImagePreviewCompleted(Me, New GetImagePreviewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetDocumentPreview", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDocumentPreview(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Takes the same three strings as GetImagePreview and differs only in the operation
            ' name and SOAP action. Which kind of preview is requested therefore depends only on
            ' which method the caller picks.
            Dim results() As Object = Me.Invoke("GetDocumentPreview", New Object() {sSite, sFolderName, sFileLeaf})
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetDocumentPreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String)
            ' Forwards the three strings with a Nothing userState.
            Me.GetDocumentPreviewAsync(sSite, sFolderName, sFileLeaf, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetDocumentPreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetDocumentPreviewOperationCompleted Is Nothing) Then
                Me.GetDocumentPreviewOperationCompleted = AddressOf Me.OnGetDocumentPreviewOperationCompleted
            End If
            ' The string "GetDocumentPreview" must match the blocking method's name, just as it
            ' does for Invoke, because the request metadata is looked up by that name.
            Me.InvokeAsync("GetDocumentPreview", New Object() {sSite, sFolderName, sFileLeaf}, Me.GetDocumentPreviewOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDocumentPreviewOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDocumentPreviewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDocumentPreviewCompleted(Me, New GetDocumentPreviewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetPDFPage", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPDFPage(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal iPage As Integer) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The page number is sent as an element named iPage, whereas GetDocumentPreviewPaged
            ' sends nPage. These names are part of the wire contract and cannot be made to match
            ' without changing what the server expects. The client does not check the range, so
            ' zero or a negative value is sent unchanged.
            Dim results() As Object = Me.Invoke("GetPDFPage", New Object() {sSite, sFolderName, sFileLeaf, iPage})
            ' The decoded bytes of the requested page come back as one array.
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetPDFPageAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal iPage As Integer)
            ' Forwards the page number and a Nothing userState.
            Me.GetPDFPageAsync(sSite, sFolderName, sFileLeaf, iPage, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetPDFPageAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal iPage As Integer, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetPDFPageOperationCompleted Is Nothing) Then
                Me.GetPDFPageOperationCompleted = AddressOf Me.OnGetPDFPageOperationCompleted
            End If
            ' The array order of site, folder, leaf and then page must stay in step with the
            ' GetPDFPage parameters.
            Me.InvokeAsync("GetPDFPage", New Object() {sSite, sFolderName, sFileLeaf, iPage}, Me.GetPDFPageOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPDFPageOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPDFPageCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPDFPageCompleted(Me, New GetPDFPageCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetPDFPreview", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPDFPreview(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Same three-string request shape as the other preview calls, sent as the
            ' GetPDFPreview operation.
            Dim results() As Object = Me.Invoke("GetPDFPreview", New Object() {sSite, sFolderName, sFileLeaf})
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetPDFPreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String)
            ' Forwards the three strings with a Nothing userState.
            Me.GetPDFPreviewAsync(sSite, sFolderName, sFileLeaf, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetPDFPreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetPDFPreviewOperationCompleted Is Nothing) Then
                Me.GetPDFPreviewOperationCompleted = AddressOf Me.OnGetPDFPreviewOperationCompleted
            End If
            ' The response is reported through OnGetPDFPreviewOperationCompleted.
            Me.InvokeAsync("GetPDFPreview", New Object() {sSite, sFolderName, sFileLeaf}, Me.GetPDFPreviewOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPDFPreviewOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPDFPreviewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPDFPreviewCompleted(Me, New GetPDFPreviewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetEmailPreview", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmailPreview(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Same three-string request shape, sent as the GetEmailPreview operation. The reply is
            ' bytes, whereas GetEmailHeaderDetails returns XML for the same item.
            Dim results() As Object = Me.Invoke("GetEmailPreview", New Object() {sSite, sFolderName, sFileLeaf})
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetEmailPreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String)
            ' Forwards the three strings with a Nothing userState.
            Me.GetEmailPreviewAsync(sSite, sFolderName, sFileLeaf, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetEmailPreviewAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetEmailPreviewOperationCompleted Is Nothing) Then
                Me.GetEmailPreviewOperationCompleted = AddressOf Me.OnGetEmailPreviewOperationCompleted
            End If
            ' Sends the same argument array as the blocking GetEmailPreview.
            Me.InvokeAsync("GetEmailPreview", New Object() {sSite, sFolderName, sFileLeaf}, Me.GetEmailPreviewOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetEmailPreviewOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEmailPreviewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEmailPreviewCompleted(Me, New GetEmailPreviewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetEmailHeaderDetails", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEmailHeaderDetails(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String) As System.Xml.XmlNode
            ' Unlike the preview calls, this returns the reply as a System.Xml.XmlNode. The header
            ' details are not mapped to typed fields, so callers walk the XML themselves.
            Dim results() As Object = Me.Invoke("GetEmailHeaderDetails", New Object() {sSite, sFolderName, sFileLeaf})
            ' The cast fails at run time if the reply holds something other than an XML node.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetEmailHeaderDetailsAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String)
            ' Forwards the three strings with a Nothing userState.
            Me.GetEmailHeaderDetailsAsync(sSite, sFolderName, sFileLeaf, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetEmailHeaderDetailsAsync(ByVal sSite As String, ByVal sFolderName As String, ByVal sFileLeaf As String, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetEmailHeaderDetailsOperationCompleted Is Nothing) Then
                Me.GetEmailHeaderDetailsOperationCompleted = AddressOf Me.OnGetEmailHeaderDetailsOperationCompleted
            End If
            ' Sends the same argument array as the blocking GetEmailHeaderDetails.
            Me.InvokeAsync("GetEmailHeaderDetails", New Object() {sSite, sFolderName, sFileLeaf}, Me.GetEmailHeaderDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetEmailHeaderDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetEmailHeaderDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetEmailHeaderDetailsCompleted(Me, New GetEmailHeaderDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFavourites", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFavourites() As System.Xml.XmlNode
            ' Sends an empty parameter list and returns the favourites as raw XML. This is the
            ' same XmlNode form that SaveFavourites sends back.
            Dim results() As Object = Me.Invoke("GetFavourites", New Object(-1) {})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetFavouritesAsync()
            ' Forwards a Nothing userState.
            Me.GetFavouritesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetFavouritesAsync(ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetFavouritesOperationCompleted Is Nothing) Then
                Me.GetFavouritesOperationCompleted = AddressOf Me.OnGetFavouritesOperationCompleted
            End If
            ' Sends an empty argument array, like the blocking GetFavourites.
            Me.InvokeAsync("GetFavourites", New Object(-1) {}, Me.GetFavouritesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFavouritesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetFavouritesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetFavouritesCompleted(Me, New GetFavouritesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetMachineName", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMachineName() As String
            ' Takes no parameters and returns element 0 of the reply as a String.
            Dim results() As Object = Me.Invoke("GetMachineName", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetMachineNameAsync()
            ' Forwards a Nothing userState.
            Me.GetMachineNameAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetMachineNameAsync(ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetMachineNameOperationCompleted Is Nothing) Then
                Me.GetMachineNameOperationCompleted = AddressOf Me.OnGetMachineNameOperationCompleted
            End If
            ' The response is reported through OnGetMachineNameOperationCompleted.
            Me.InvokeAsync("GetMachineName", New Object(-1) {}, Me.GetMachineNameOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetMachineNameOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMachineNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetMachineNameCompleted(Me, New GetMachineNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFarmServers", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFarmServers(ByVal sServiceName As String) As System.Xml.XmlNode
            ' sServiceName is the only argument. It is passed to Invoke as given, with no check on
            ' the client side.
            Dim results() As Object = Me.Invoke("GetFarmServers", New Object() {sServiceName})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetFarmServersAsync(ByVal sServiceName As String)
            ' Forwards the service name with a Nothing userState.
            Me.GetFarmServersAsync(sServiceName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetFarmServersAsync(ByVal sServiceName As String, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetFarmServersOperationCompleted Is Nothing) Then
                Me.GetFarmServersOperationCompleted = AddressOf Me.OnGetFarmServersOperationCompleted
            End If
            ' Sends the same one-element array as the blocking GetFarmServers.
            Me.InvokeAsync("GetFarmServers", New Object() {sServiceName}, Me.GetFarmServersOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFarmServersOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetFarmServersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetFarmServersCompleted(Me, New GetFarmServersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/SaveFavourites", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveFavourites(ByVal xmlFavorites As System.Xml.XmlNode) As System.Xml.XmlNode
            ' The XmlNode argument becomes the content of the xmlFavorites element in the request,
            ' and the reply is read back as another XmlNode. The parameter is spelled xmlFavorites
            ' while the operation is SaveFavourites; both spellings are on the wire and must stay
            ' as they are.
            Dim results() As Object = Me.Invoke("SaveFavourites", New Object() {xmlFavorites})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SaveFavouritesAsync(ByVal xmlFavorites As System.Xml.XmlNode)
            ' Forwards the node with a Nothing userState.
            Me.SaveFavouritesAsync(xmlFavorites, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveFavouritesAsync(ByVal xmlFavorites As System.Xml.XmlNode, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.SaveFavouritesOperationCompleted Is Nothing) Then
                Me.SaveFavouritesOperationCompleted = AddressOf Me.OnSaveFavouritesOperationCompleted
            End If
            ' The array holds the caller's node reference rather than a copy made here.
            Me.InvokeAsync("SaveFavourites", New Object() {xmlFavorites}, Me.SaveFavouritesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveFavouritesOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveFavouritesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveFavouritesCompleted(Me, New SaveFavouritesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetItemsMetaData", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetItemsMetaData(ByVal sWebURL As String, ByVal sDocLib As String, ByVal sItemID As String) As String
            ' Uses different parameter names from the preview calls: sWebURL, sDocLib and sItemID.
            ' It returns the metadata as a single String rather than XML, so the caller must parse
            ' any structure in it.
            Dim results() As Object = Me.Invoke("GetItemsMetaData", New Object() {sWebURL, sDocLib, sItemID})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetItemsMetaDataAsync(ByVal sWebURL As String, ByVal sDocLib As String, ByVal sItemID As String)
            ' Forwards the three strings with a Nothing userState.
            Me.GetItemsMetaDataAsync(sWebURL, sDocLib, sItemID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetItemsMetaDataAsync(ByVal sWebURL As String, ByVal sDocLib As String, ByVal sItemID As String, ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetItemsMetaDataOperationCompleted Is Nothing) Then
                Me.GetItemsMetaDataOperationCompleted = AddressOf Me.OnGetItemsMetaDataOperationCompleted
            End If
            ' Sends the same argument array as the blocking GetItemsMetaData.
            Me.InvokeAsync("GetItemsMetaData", New Object() {sWebURL, sDocLib, sItemID}, Me.GetItemsMetaDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetItemsMetaDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetItemsMetaDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetItemsMetaDataCompleted(Me, New GetItemsMetaDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/CheckPtr", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckPtr() As String
            ' Takes no parameters and returns element 0 of the reply as a String.
            Dim results() As Object = Me.Invoke("CheckPtr", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CheckPtrAsync()
            ' Forwards a Nothing userState.
            Me.CheckPtrAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CheckPtrAsync(ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.CheckPtrOperationCompleted Is Nothing) Then
                Me.CheckPtrOperationCompleted = AddressOf Me.OnCheckPtrOperationCompleted
            End If
            ' The response is reported through OnCheckPtrOperationCompleted.
            Me.InvokeAsync("CheckPtr", New Object(-1) {}, Me.CheckPtrOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckPtrOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckPtrCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckPtrCompleted(Me, New CheckPtrCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetDMFLogs", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDMFLogs() As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The whole payload arrives in one response and is decoded into a single Byte array in
            ' memory. Its size therefore sets how much memory this call needs.
            Dim results() As Object = Me.Invoke("GetDMFLogs", New Object(-1) {})
            Return CType(results(0),Byte())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetDMFLogsAsync()
            ' Forwards a Nothing userState.
            Me.GetDMFLogsAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetDMFLogsAsync(ByVal userState As Object)
            ' Same one-time delegate caching as the other operations.
            If (Me.GetDMFLogsOperationCompleted Is Nothing) Then
                Me.GetDMFLogsOperationCompleted = AddressOf Me.OnGetDMFLogsOperationCompleted
            End If
            ' Sends an empty argument array, like the blocking GetDMFLogs.
            Me.InvokeAsync("GetDMFLogs", New Object(-1) {}, Me.GetDMFLogsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDMFLogsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDMFLogsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDMFLogsCompleted(Me, New GetDMFLogsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class unchanged. The userState must be the same object that was
            ' passed to an ...Async call, because the pending call is matched by that token. Calls
            ' started with a Nothing userState cannot be picked out this way.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for an absolute URL whose host is localhost, compared without regard
        ''' to case, and whose port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing returns False before the Uri constructor is reached, which would otherwise
            ' throw on it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw UriFormatException here
            ' instead of returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetTermsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw object array from the SOAP response. It is set once in the constructor and read only
        ''' through Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so code outside this assembly cannot create these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The exception, cancelled flag and userState are handed to AsyncCompletedEventArgs,
            ' which exposes them as Error, Cancelled and UserState.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' RaiseExceptionIfNecessary throws if the call was cancelled, or wraps Error in a
                ' TargetInvocationException if it failed. The value below can therefore be read
                ' only after a successful call.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is the operation's return value, cast to an XmlNode. A nil reply
                ' leaves Nothing.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
