' SOAP client proxy built on SoapHttpClientProtocol for a remote service with five operations:
' updating an id's location, and fetching info, a version string, a list item or a list. Each
' operation has a blocking form that calls Invoke and casts the first returned value. It also has
' an event-based form that calls InvokeAsync with a callback created on first use. That callback
' raises the matching Completed event with an args class whose Result rethrows any stored error.
' The constructor and the shadowed Url and UseDefaultCredentials setters share one flag, which
' switches default credentials on for a local service and off again when leaving it.
Option Strict On
Option Explicit On


Namespace UDNWebService

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="UdnServiceSoap", [Namespace]:="http://www.rallavik.com.au/UdnService")>  _
    Public Class UdnService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback for finished asynchronous UpdateLocationForId calls; it stays Nothing until the
        ''' first async call creates it, then every later call reuses it.
        ''' </summary>
        Private UpdateLocationForIdOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials count as chosen, either by a caller's assignment or because the
        ''' service was not local at construction; while it is False, the Url setter may switch
        ''' default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowed Url setter below, so its credential rule already
            ' applies to the configured address.
            Me.Url = My.MySettings.Default.RallaVik_DMF_Utilities_UDNWebService_UdnService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The shadowed setter also marks the choice explicit, so the next line must follow
                ' it to clear that mark; otherwise a later move to a remote URL would keep default
                ' credentials on.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A service that is not local at construction counts as an explicit choice, so
                ' later Url changes leave credentials alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when all three conditions hold: the current
                ' URL is local, no caller set credentials, and the new URL is not local. Example:
                ' current host localhost on port 8080, flag False, new URL on a remote host →
                ' credentials off. If the new URL is localhost on port 9000, nothing changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any caller assignment, True or False, pins the choice so the Url setter no
                ' longer overrides it.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event UpdateLocationForIdCompleted As UpdateLocationForIdCompletedEventHandler
        
        '''<remarks/>
        Public Event GetInfoCompleted As GetInfoCompletedEventHandler
        
        '''<remarks/>
        Public Event GetVersionCompleted As GetVersionCompletedEventHandler
        
        '''<remarks/>
        Public Event GetListItemCompleted As GetListItemCompletedEventHandler
        
        '''<remarks/>
        Public Event GetListCompleted As GetListCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/UdnService/UpdateLocationForId", RequestNamespace:="http://www.rallavik.com.au/UdnService", ResponseNamespace:="http://www.rallavik.com.au/UdnService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UpdateLocationForId(ByVal id As String, ByVal oldserverrelativeurl As String, ByVal newserverrelativeurl As String)
            ' One-way call whose three strings are sent in the service's parameter order; no
            ' response value is read, and a SOAP fault surfaces as an exception from Invoke.
            Me.Invoke("UpdateLocationForId", New Object() {id, oldserverrelativeurl, newserverrelativeurl})
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateLocationForIdAsync(ByVal id As String, ByVal oldserverrelativeurl As String, ByVal newserverrelativeurl As String)
            ' Convenience overload that passes Nothing as the user state.
            Me.UpdateLocationForIdAsync(id, oldserverrelativeurl, newserverrelativeurl, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UpdateLocationForIdAsync(ByVal id As String, ByVal oldserverrelativeurl As String, ByVal newserverrelativeurl As String, ByVal userState As Object)
            ' Creates the callback delegate once and caches it in its field, so later async calls
            ' reuse the same instance.
            If (Me.UpdateLocationForIdOperationCompleted Is Nothing) Then
                Me.UpdateLocationForIdOperationCompleted = AddressOf Me.OnUpdateLocationForIdOperationCompleted
            End If
            ' Returns at once; the base class sends the request and later invokes the cached
            ' callback, carrying userState through to the event args.
            Me.InvokeAsync("UpdateLocationForId", New Object() {id, oldserverrelativeurl, newserverrelativeurl}, Me.UpdateLocationForIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateLocationForIdOperationCompleted(ByVal arg As Object)
            ' The event's implicit backing field is Nothing when no handler is attached, and the
            ' outcome of the call, including any error, is then dropped.
            If (Not (Me.UpdateLocationForIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' No result array is passed because the operation returns nothing, so handlers get
                ' only the error, the cancel flag and the user state.
                RaiseEvent UpdateLocationForIdCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/UdnService/GetInfo", RequestNamespace:="http://www.rallavik.com.au/UdnService", ResponseNamespace:="http://www.rallavik.com.au/UdnService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetInfo(ByVal url As String) As System.Xml.XmlElement
            ' Invoke returns the response's output values as an object array; element 0 is the
            ' operation's return value.
            Dim results() As Object = Me.Invoke("GetInfo", New Object() {url})
            ' Under Option Strict, CType throws InvalidCastException if that value is not an
            ' XmlElement; Nothing passes through as Nothing.
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetInfoAsync(ByVal url As String)
            Me.GetInfoAsync(url, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetInfoAsync(ByVal url As String, ByVal userState As Object)
            ' Same lazy callback creation as UpdateLocationForIdAsync, with its own field.
            If (Me.GetInfoOperationCompleted Is Nothing) Then
                Me.GetInfoOperationCompleted = AddressOf Me.OnGetInfoOperationCompleted
            End If
            Me.InvokeAsync("GetInfo", New Object() {url}, Me.GetInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands over the raw result array; the XmlElement is extracted only when a handler
                ' reads Result.
                RaiseEvent GetInfoCompleted(Me, New GetInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/UdnService/GetVersion", RequestNamespace:="http://www.rallavik.com.au/UdnService", ResponseNamespace:="http://www.rallavik.com.au/UdnService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersion() As String
            ' New Object(-1) {} is an empty argument array, because this operation takes no
            ' parameters.
            Dim results() As Object = Me.Invoke("GetVersion", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetVersionAsync()
            Me.GetVersionAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetVersionAsync(ByVal userState As Object)
            If (Me.GetVersionOperationCompleted Is Nothing) Then
                Me.GetVersionOperationCompleted = AddressOf Me.OnGetVersionOperationCompleted
            End If
            ' Also sends an empty argument array, together with the cached callback and the user
            ' state.
            Me.InvokeAsync("GetVersion", New Object(-1) {}, Me.GetVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetVersionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers read the version through Result, which rethrows a failure or
                ' cancellation first.
                RaiseEvent GetVersionCompleted(Me, New GetVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/UdnService/GetListItem", RequestNamespace:="http://www.rallavik.com.au/UdnService", ResponseNamespace:="http://www.rallavik.com.au/UdnService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetListItem(ByVal url As String) As System.Xml.XmlElement
            ' Same request shape as GetInfo: one url string in, the first output cast to
            ' XmlElement.
            Dim results() As Object = Me.Invoke("GetListItem", New Object() {url})
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetListItemAsync(ByVal url As String)
            Me.GetListItemAsync(url, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetListItemAsync(ByVal url As String, ByVal userState As Object)
            If (Me.GetListItemOperationCompleted Is Nothing) Then
                Me.GetListItemOperationCompleted = AddressOf Me.OnGetListItemOperationCompleted
            End If
            ' Starts the request without blocking; the outcome arrives through
            ' GetListItemCompleted only if a handler is attached by the time the callback runs.
            Me.InvokeAsync("GetListItem", New Object() {url}, Me.GetListItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListItemOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The result array is wrapped unread; casting waits until Result is read.
                RaiseEvent GetListItemCompleted(Me, New GetListItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/UdnService/GetList", RequestNamespace:="http://www.rallavik.com.au/UdnService", ResponseNamespace:="http://www.rallavik.com.au/UdnService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetList(ByVal url As String) As System.Xml.XmlElement
            ' Same request shape as GetInfo and GetListItem, under the GetList operation name.
            Dim results() As Object = Me.Invoke("GetList", New Object() {url})
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetListAsync(ByVal url As String)
            Me.GetListAsync(url, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetListAsync(ByVal url As String, ByVal userState As Object)
            If (Me.GetListOperationCompleted Is Nothing) Then
                Me.GetListOperationCompleted = AddressOf Me.OnGetListOperationCompleted
            End If
            ' Uses its own cached callback, so completions of different operations never share a
            ' handler.
            Me.InvokeAsync("GetList", New Object() {url}, Me.GetListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Result rethrows a stored error or cancellation before reading the returned
                ' element.
                RaiseEvent GetListCompleted(Me, New GetListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Asks the base class to cancel the pending async call that was started with this same
            ' userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local when its host is localhost, compared case-insensitively, and its
        ''' port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or String.Empty gives False without parsing; other text that is not an
            ' absolute URI makes the New Uri call throw UriFormatException.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: localhost on port 8080 → True. An http URL on localhost with no port uses
            ' default port 80 → False. A loopback IP address never matches because only the host
            ' name is compared.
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
    Public Class GetInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw output values of the response; index 0 holds the return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code inside this assembly, such as the proxy's completion callback, can
        ''' create these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                ' Throws before reading results: a TargetInvocationException wrapping Error if the
                ' call failed, or an InvalidOperationException if it was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the version response's outputs; index 0 is the version string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Same guard as the other args classes, so a failed call never yields a stale or
                ' missing value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetListItemCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the list-item response's outputs; index 0 is the returned element.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                ' Rethrows a failure or cancellation before the cast, so handlers should read
                ' Result only after checking Error and Cancelled, or be ready to catch.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the list response's outputs; index 0 is the returned element.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                Me.RaiseExceptionIfNecessary
                ' A non-XmlElement value fails the cast with InvalidCastException, and Nothing is
                ' returned as Nothing.
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
End Namespace
