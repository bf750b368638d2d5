' Calls the operations of a remote SOAP message service on behalf of local code, each through a
' matching synchronous method and a pair of asynchronous overloads on one client object. A
' synchronous method packs its arguments, in declaration order, into an object array, blocks in
' the inherited Invoke, and casts the first returned element to its declared type. An asynchronous
' overload creates its completion delegate once, then hands the same argument array to
' InvokeAsync. The delegate later turns the generic completion data into a typed event for
' subscribers. The delegate fields and events these methods use are shared by every call made
' through the same instance.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace RallaVik.DMF.Service.MOSS
    
    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The SOAPAction URI, the request and response namespaces, literal use and wrapped style
        ''' together fix the wire shape: the arguments become child elements of one element named
        ''' after the operation, all in the request namespace. Changing any of these values changes
        ''' the message the server receives, so they must match the service description exactly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/AdvancedUpdateBDCIDProperty", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedUpdateBDCIDProperty(ByVal sThisServer As String, ByVal sSiteURL As String, ByVal sDocumentLibraryName As String, ByVal sItemID As Integer, ByVal sFieldName As String, ByVal sID As String) As String
            ' Invoke finds this method's SOAP metadata by the string name, so the string must stay
            ' identical to the method name. The array order must follow the parameter order of the
            ' signature, because values are matched to parameters by position. sItemID is an
            ' Integer and is written as an integer element, not as text.
            Dim results() As Object = Me.Invoke("AdvancedUpdateBDCIDProperty", New Object() {sThisServer, sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID})
            ' Element 0 of the results array holds the operation's return value. If the response
            ' carries no value, the cast yields Nothing and not an empty string.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Convenience overload. It forwards every argument and passes Nothing as userState, so the
        ''' completion event cannot tell this call apart from others started the same way.
        ''' </summary>
        Public Overloads Sub AdvancedUpdateBDCIDPropertyAsync(ByVal sThisServer As String, ByVal sSiteURL As String, ByVal sDocumentLibraryName As String, ByVal sItemID As Integer, ByVal sFieldName As String, ByVal sID As String)
            Me.AdvancedUpdateBDCIDPropertyAsync(sThisServer, sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID, Nothing)
        End Sub
        
        Public Overloads Sub AdvancedUpdateBDCIDPropertyAsync(ByVal sThisServer As String, ByVal sSiteURL As String, ByVal sDocumentLibraryName As String, ByVal sItemID As Integer, ByVal sFieldName As String, ByVal sID As String, ByVal userState As Object)
            ' The delegate is created only on the first asynchronous call and then reused. Later
            ' calls on this instance skip the allocation but still route to the same handler.
            If (Me.AdvancedUpdateBDCIDPropertyOperationCompleted Is Nothing) Then
                Me.AdvancedUpdateBDCIDPropertyOperationCompleted = AddressOf Me.OnAdvancedUpdateBDCIDPropertyOperationCompleted
            End If
            ' InvokeAsync returns at once. The argument array is built the same way as in the
            ' synchronous method, and userState comes back unchanged in the completion event,
            ' which lets a caller match each result to the request that produced it.
            Me.InvokeAsync("AdvancedUpdateBDCIDProperty", New Object() {sThisServer, sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID}, Me.AdvancedUpdateBDCIDPropertyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler passed to InvokeAsync. It receives the outcome as a plain Object,
        ''' because the delegate signature carries no type information.
        ''' </summary>
        Private Sub OnAdvancedUpdateBDCIDPropertyOperationCompleted(ByVal arg As Object)
            ' AdvancedUpdateBDCIDPropertyCompletedEvent is the hidden backing field Visual Basic
            ' creates for the event. It is Nothing when no handler is attached, and in that case
            ' the result, including any error or cancellation, is dropped without notice.
            If (Not (Me.AdvancedUpdateBDCIDPropertyCompletedEvent) Is Nothing) Then
                ' The cast assumes InvokeAsync always passes an InvokeCompletedEventArgs. Anything
                ' else would throw an InvalidCastException inside the callback.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed event args.
                ' Subscribers must check Error and Cancelled before they use the result.
                RaiseEvent AdvancedUpdateBDCIDPropertyCompleted(Me, New AdvancedUpdateBDCIDPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetPersonalSites has no parameters. The wrapped request element is therefore sent with
        ''' no children, and only the string return value comes back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetPersonalSites", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPersonalSites() As String
            ' New Object(-1) {} declares an upper bound of -1, which gives an array of length 0.
            ' That matches the zero declared parameters. Passing Nothing here would not be the
            ' same as passing an empty argument list.
            Dim results() As Object = Me.Invoke("GetPersonalSites", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards to the full overload with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetPersonalSitesAsync()
            Me.GetPersonalSitesAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy delegate setup as the other asynchronous overloads. The delegate field for
        ''' this operation is separate, so its handler never sees results from other operations.
        ''' </summary>
        Public Overloads Sub GetPersonalSitesAsync(ByVal userState As Object)
            If (Me.GetPersonalSitesOperationCompleted Is Nothing) Then
                Me.GetPersonalSitesOperationCompleted = AddressOf Me.OnGetPersonalSitesOperationCompleted
            End If
            ' The empty argument array must match the one used by the synchronous call. Otherwise
            ' the asynchronous request would differ from the synchronous one.
            Me.InvokeAsync("GetPersonalSites", New Object(-1) {}, Me.GetPersonalSitesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetPersonalSitesCompleted only when a handler is attached. Otherwise the
        ''' completion is ignored.
        ''' </summary>
        Private Sub OnGetPersonalSitesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPersonalSitesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPersonalSitesCompleted(Me, New GetPersonalSitesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' WebQuery returns an XmlNode. The serializer hands back the raw XML content of the
        ''' response element, so the caller must read the node structure itself.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/WebQuery", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WebQuery(ByVal sSiteID As String, ByVal sWebID As String, ByVal sQuery As String) As System.Xml.XmlNode
            ' Three strings are sent in the order sSiteID, sWebID, sQuery. Reordering the
            ' parameters without reordering this array would send the values under the wrong
            ' element names.
            Dim results() As Object = Me.Invoke("WebQuery", New Object() {sSiteID, sWebID, sQuery})
            ' The cast to XmlNode succeeds only when the serializer produced a node. An empty
            ' response yields Nothing, so callers should check for Nothing before walking the
            ' tree.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub WebQueryAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sQuery As String)
            Me.WebQueryAsync(sSiteID, sWebID, sQuery, Nothing)
        End Sub
        
        ''' <summary>
        ''' The delegate is created on first use only. Each call still gets its own InvokeAsync
        ''' request, with its own userState.
        ''' </summary>
        Public Overloads Sub WebQueryAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sQuery As String, ByVal userState As Object)
            If (Me.WebQueryOperationCompleted Is Nothing) Then
                Me.WebQueryOperationCompleted = AddressOf Me.OnWebQueryOperationCompleted
            End If
            Me.InvokeAsync("WebQuery", New Object() {sSiteID, sWebID, sQuery}, Me.WebQueryOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The typed WebQueryCompletedEventArgs wraps the untyped Results array. The arguments are
        ''' built only when a subscriber exists.
        ''' </summary>
        Private Sub OnWebQueryOperationCompleted(ByVal arg As Object)
            If (Not (Me.WebQueryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WebQueryCompleted(Me, New WebQueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' sIncludeDocLibs is declared as a String and not as a Boolean, so whatever text the
        ''' caller supplies is sent as is and no conversion happens on the client.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/SiteTreeQuery", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SiteTreeQuery(ByVal sThisServer As String, ByVal sQuery As String, ByVal sIncludeDocLibs As String) As System.Xml.XmlNode
            ' The argument order is sThisServer, sQuery, sIncludeDocLibs. It must follow the
            ' signature so that each value is written under its own parameter element.
            Dim results() As Object = Me.Invoke("SiteTreeQuery", New Object() {sThisServer, sQuery, sIncludeDocLibs})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub SiteTreeQueryAsync(ByVal sThisServer As String, ByVal sQuery As String, ByVal sIncludeDocLibs As String)
            Me.SiteTreeQueryAsync(sThisServer, sQuery, sIncludeDocLibs, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the SiteTreeQuery completion delegate, then starts the request without
        ''' blocking.
        ''' </summary>
        Public Overloads Sub SiteTreeQueryAsync(ByVal sThisServer As String, ByVal sQuery As String, ByVal sIncludeDocLibs As String, ByVal userState As Object)
            If (Me.SiteTreeQueryOperationCompleted Is Nothing) Then
                Me.SiteTreeQueryOperationCompleted = AddressOf Me.OnSiteTreeQueryOperationCompleted
            End If
            Me.InvokeAsync("SiteTreeQuery", New Object() {sThisServer, sQuery, sIncludeDocLibs}, Me.SiteTreeQueryOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Drops the completion silently when no handler is attached to SiteTreeQueryCompleted.
        ''' </summary>
        Private Sub OnSiteTreeQueryOperationCompleted(ByVal arg As Object)
            If (Not (Me.SiteTreeQueryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SiteTreeQueryCompleted(Me, New SiteTreeQueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The name starts with a lowercase letter, and the same casing appears in the SOAPAction
        ''' URI and in the Invoke string. All three must stay consistent, because both the lookup
        ''' and the wire element name depend on it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchSharePoint", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function searchSharePoint(ByVal siteURL As String, ByVal sql As String) As System.Xml.XmlNode
            ' siteURL and sql are passed through unchanged. The client neither checks nor escapes
            ' the query text; the serializer only XML-encodes it as element content.
            Dim results() As Object = Me.Invoke("searchSharePoint", New Object() {siteURL, sql})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub searchSharePointAsync(ByVal siteURL As String, ByVal sql As String)
            Me.searchSharePointAsync(siteURL, sql, Nothing)
        End Sub
        
        ''' <summary>
        ''' Separate delegate field from searchSharePoint2 and the other search variants, so each
        ''' operation's completions go to its own handler.
        ''' </summary>
        Public Overloads Sub searchSharePointAsync(ByVal siteURL As String, ByVal sql As String, ByVal userState As Object)
            If (Me.searchSharePointOperationCompleted Is Nothing) Then
                Me.searchSharePointOperationCompleted = AddressOf Me.OnsearchSharePointOperationCompleted
            End If
            Me.InvokeAsync("searchSharePoint", New Object() {siteURL, sql}, Me.searchSharePointOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises searchSharePointCompleted with the typed args, or does nothing when there is no
        ''' subscriber.
        ''' </summary>
        Private Sub OnsearchSharePointOperationCompleted(ByVal arg As Object)
            If (Not (Me.searchSharePointCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent searchSharePointCompleted(Me, New searchSharePointCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' trimDuplicates and enableStemming are declared as strings. Their text is sent verbatim,
        ''' so a value such as "True" reaches the server exactly as written.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchSharePoint2", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function searchSharePoint2(ByVal siteURL As String, ByVal sql As String, ByVal trimDuplicates As String, ByVal enableStemming As String) As System.Xml.XmlNode
            ' There are four arguments, in signature order. Adding a parameter means updating this
            ' array, the asynchronous array, and both asynchronous overload signatures together.
            Dim results() As Object = Me.Invoke("searchSharePoint2", New Object() {siteURL, sql, trimDuplicates, enableStemming})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards all four search arguments with Nothing as userState.
        ''' </summary>
        Public Overloads Sub searchSharePoint2Async(ByVal siteURL As String, ByVal sql As String, ByVal trimDuplicates As String, ByVal enableStemming As String)
            Me.searchSharePoint2Async(siteURL, sql, trimDuplicates, enableStemming, Nothing)
        End Sub
        
        Public Overloads Sub searchSharePoint2Async(ByVal siteURL As String, ByVal sql As String, ByVal trimDuplicates As String, ByVal enableStemming As String, ByVal userState As Object)
            If (Me.searchSharePoint2OperationCompleted Is Nothing) Then
                Me.searchSharePoint2OperationCompleted = AddressOf Me.OnsearchSharePoint2OperationCompleted
            End If
            ' Uses the same four-element array layout as the synchronous call, so both paths
            ' produce identical request bodies.
            Me.InvokeAsync("searchSharePoint2", New Object() {siteURL, sql, trimDuplicates, enableStemming}, Me.searchSharePoint2OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for searchSharePoint2. It copies the outcome into
        ''' searchSharePoint2CompletedEventArgs.
        ''' </summary>
        Private Sub OnsearchSharePoint2OperationCompleted(ByVal arg As Object)
            If (Not (Me.searchSharePoint2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent searchSharePoint2Completed(Me, New searchSharePoint2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' nRowCount is an Integer written as an integer element. No range check is done here, so 0
        ''' or negative counts reach the service unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchSharePointSQL", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function searchSharePointSQL(ByVal siteURL As String, ByVal sql As String, ByVal nRowCount As Integer) As System.Xml.XmlNode
            ' The boxed Integer in the object array is serialized by its runtime type. The
            ' declared Integer type of the parameter keeps it from being sent as text.
            Dim results() As Object = Me.Invoke("searchSharePointSQL", New Object() {siteURL, sql, nRowCount})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub searchSharePointSQLAsync(ByVal siteURL As String, ByVal sql As String, ByVal nRowCount As Integer)
            Me.searchSharePointSQLAsync(siteURL, sql, nRowCount, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazily created delegate pattern, keyed to the searchSharePointSQL completion
        ''' handler.
        ''' </summary>
        Public Overloads Sub searchSharePointSQLAsync(ByVal siteURL As String, ByVal sql As String, ByVal nRowCount As Integer, ByVal userState As Object)
            If (Me.searchSharePointSQLOperationCompleted Is Nothing) Then
                Me.searchSharePointSQLOperationCompleted = AddressOf Me.OnsearchSharePointSQLOperationCompleted
            End If
            Me.InvokeAsync("searchSharePointSQL", New Object() {siteURL, sql, nRowCount}, Me.searchSharePointSQLOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises searchSharePointSQLCompleted only when a handler exists.
        ''' </summary>
        Private Sub OnsearchSharePointSQLOperationCompleted(ByVal arg As Object)
            If (Not (Me.searchSharePointSQLCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent searchSharePointSQLCompleted(Me, New searchSharePointSQLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' sKeywords and sLocations are plain strings. Any list format inside sLocations is left
        ''' entirely to the caller and the server; nothing here splits or validates it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchSharePointLocations", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function searchSharePointLocations(ByVal siteURL As String, ByVal sKeywords As String, ByVal sLocations As String) As System.Xml.XmlNode
            ' The three arguments are sent in signature order: siteURL, sKeywords, sLocations.
            Dim results() As Object = Me.Invoke("searchSharePointLocations", New Object() {siteURL, sKeywords, sLocations})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub searchSharePointLocationsAsync(ByVal siteURL As String, ByVal sKeywords As String, ByVal sLocations As String)
            Me.searchSharePointLocationsAsync(siteURL, sKeywords, sLocations, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the locations search without blocking. The result arrives through
        ''' OnsearchSharePointLocationsOperationCompleted.
        ''' </summary>
        Public Overloads Sub searchSharePointLocationsAsync(ByVal siteURL As String, ByVal sKeywords As String, ByVal sLocations As String, ByVal userState As Object)
            If (Me.searchSharePointLocationsOperationCompleted Is Nothing) Then
                Me.searchSharePointLocationsOperationCompleted = AddressOf Me.OnsearchSharePointLocationsOperationCompleted
            End If
            Me.InvokeAsync("searchSharePointLocations", New Object() {siteURL, sKeywords, sLocations}, Me.searchSharePointLocationsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the generic completion data into searchSharePointLocationsCompletedEventArgs
        ''' for subscribers.
        ''' </summary>
        Private Sub OnsearchSharePointLocationsOperationCompleted(ByVal arg As Object)
            If (Not (Me.searchSharePointLocationsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent searchSharePointLocationsCompleted(Me, New searchSharePointLocationsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' nStart and nMaxResults are sent as integers without any check. For example, nStart = 20
        ''' and nMaxResults = 10 reach the service as exactly those two values, and how they select
        ''' rows is decided there.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchSharePointPaged", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function searchSharePointPaged(ByVal siteURL As String, ByVal sql As String, ByVal nStart As Integer, ByVal nMaxResults As Integer) As System.Xml.XmlNode
            ' The four-element array keeps the order siteURL, sql, nStart, nMaxResults, matching
            ' the signature positions.
            Dim results() As Object = Me.Invoke("searchSharePointPaged", New Object() {siteURL, sql, nStart, nMaxResults})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState, so parallel page requests started this way cannot be
        ''' told apart in the completion event.
        ''' </summary>
        Public Overloads Sub searchSharePointPagedAsync(ByVal siteURL As String, ByVal sql As String, ByVal nStart As Integer, ByVal nMaxResults As Integer)
            Me.searchSharePointPagedAsync(siteURL, sql, nStart, nMaxResults, Nothing)
        End Sub
        
        ''' <summary>
        ''' Passing a distinct userState, such as the page number, lets a single handler place each
        ''' completed page correctly.
        ''' </summary>
        Public Overloads Sub searchSharePointPagedAsync(ByVal siteURL As String, ByVal sql As String, ByVal nStart As Integer, ByVal nMaxResults As Integer, ByVal userState As Object)
            If (Me.searchSharePointPagedOperationCompleted Is Nothing) Then
                Me.searchSharePointPagedOperationCompleted = AddressOf Me.OnsearchSharePointPagedOperationCompleted
            End If
            Me.InvokeAsync("searchSharePointPaged", New Object() {siteURL, sql, nStart, nMaxResults}, Me.searchSharePointPagedOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises searchSharePointPagedCompleted with the page result, or drops it when no handler
        ''' is attached.
        ''' </summary>
        Private Sub OnsearchSharePointPagedOperationCompleted(ByVal arg As Object)
            If (Not (Me.searchSharePointPagedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent searchSharePointPagedCompleted(Me, New searchSharePointPagedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same paging integers as searchSharePointPaged, but sends keyword text in place
        ''' of a query string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/searchSharePointKeyword", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function searchSharePointKeyword(ByVal siteURL As String, ByVal sKeywords As String, ByVal nStart As Integer, ByVal nMaxResults As Integer) As System.Xml.XmlNode
            ' The argument order is siteURL, sKeywords, nStart, nMaxResults.
            Dim results() As Object = Me.Invoke("searchSharePointKeyword", New Object() {siteURL, sKeywords, nStart, nMaxResults})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub searchSharePointKeywordAsync(ByVal siteURL As String, ByVal sKeywords As String, ByVal nStart As Integer, ByVal nMaxResults As Integer)
            Me.searchSharePointKeywordAsync(siteURL, sKeywords, nStart, nMaxResults, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the keyword-search completion delegate, then issues the request.
        ''' </summary>
        Public Overloads Sub searchSharePointKeywordAsync(ByVal siteURL As String, ByVal sKeywords As String, ByVal nStart As Integer, ByVal nMaxResults As Integer, ByVal userState As Object)
            If (Me.searchSharePointKeywordOperationCompleted Is Nothing) Then
                Me.searchSharePointKeywordOperationCompleted = AddressOf Me.OnsearchSharePointKeywordOperationCompleted
            End If
            Me.InvokeAsync("searchSharePointKeyword", New Object() {siteURL, sKeywords, nStart, nMaxResults}, Me.searchSharePointKeywordOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler for the keyword search. It wraps the outcome in
        ''' searchSharePointKeywordCompletedEventArgs.
        ''' </summary>
        Private Sub OnsearchSharePointKeywordOperationCompleted(ByVal arg As Object)
            If (Not (Me.searchSharePointKeywordCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent searchSharePointKeywordCompleted(Me, New searchSharePointKeywordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The XmlElementAttribute on the return type, with DataType base64Binary, tells the
        ''' serializer that the response element holds base64 text to decode into raw bytes. The
        ''' client does not decompress the result; the caller receives the bytes exactly as decoded.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsCompressed", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSiteCollectionsCompressed(ByVal sServerURL As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The single sServerURL argument still travels in a one-element array, because Invoke
            ' always takes its parameters as an array.
            Dim results() As Object = Me.Invoke("GetSiteCollectionsCompressed", New Object() {sServerURL})
            ' The cast to Byte() yields Nothing, not a zero-length array, when the response
            ' carries no element.
            Return CType(results(0),Byte())
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsCompressedAsync(ByVal sServerURL As String)
            Me.GetSiteCollectionsCompressedAsync(sServerURL, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy delegate setup. The decoded byte array arrives in the completion event's
        ''' Results.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsCompressedAsync(ByVal sServerURL As String, ByVal userState As Object)
            If (Me.GetSiteCollectionsCompressedOperationCompleted Is Nothing) Then
                Me.GetSiteCollectionsCompressedOperationCompleted = AddressOf Me.OnGetSiteCollectionsCompressedOperationCompleted
            End If
            Me.InvokeAsync("GetSiteCollectionsCompressed", New Object() {sServerURL}, Me.GetSiteCollectionsCompressedOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetSiteCollectionsCompressedCompleted when subscribed. The bytes stay undecoded
        ''' until a handler reads them.
        ''' </summary>
        Private Sub OnGetSiteCollectionsCompressedOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSiteCollectionsCompressedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSiteCollectionsCompressedCompleted(Me, New GetSiteCollectionsCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same input as GetSiteCollectionsCompressed, but the result comes back as an XmlNode
        ''' instead of base64 bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollections", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSiteCollections(ByVal sServerURL As String) As System.Xml.XmlNode
            ' Sends the single sServerURL argument in a one-element array.
            Dim results() As Object = Me.Invoke("GetSiteCollections", New Object() {sServerURL})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsAsync(ByVal sServerURL As String)
            Me.GetSiteCollectionsAsync(sServerURL, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the XML-returning site collection request asynchronously, with its own completion
        ''' delegate.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsAsync(ByVal sServerURL As String, ByVal userState As Object)
            If (Me.GetSiteCollectionsOperationCompleted Is Nothing) Then
                Me.GetSiteCollectionsOperationCompleted = AddressOf Me.OnGetSiteCollectionsOperationCompleted
            End If
            Me.InvokeAsync("GetSiteCollections", New Object() {sServerURL}, Me.GetSiteCollectionsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Completion handler that raises GetSiteCollectionsCompleted only when handlers are
        ''' attached.
        ''' </summary>
        Private Sub OnGetSiteCollectionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSiteCollectionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSiteCollectionsCompleted(Me, New GetSiteCollectionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Adds sUserID to the server URL argument. Both are plain strings sent unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsWithUserID", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSiteCollectionsWithUserID(ByVal sServerURL As String, ByVal sUserID As String) As System.Xml.XmlNode
            ' The argument order is sServerURL, sUserID.
            Dim results() As Object = Me.Invoke("GetSiteCollectionsWithUserID", New Object() {sServerURL, sUserID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsWithUserIDAsync(ByVal sServerURL As String, ByVal sUserID As String)
            Me.GetSiteCollectionsWithUserIDAsync(sServerURL, sUserID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the delegate for this user-scoped variant, separate from the unscoped
        ''' GetSiteCollections delegate.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsWithUserIDAsync(ByVal sServerURL As String, ByVal sUserID As String, ByVal userState As Object)
            If (Me.GetSiteCollectionsWithUserIDOperationCompleted Is Nothing) Then
                Me.GetSiteCollectionsWithUserIDOperationCompleted = AddressOf Me.OnGetSiteCollectionsWithUserIDOperationCompleted
            End If
            Me.InvokeAsync("GetSiteCollectionsWithUserID", New Object() {sServerURL, sUserID}, Me.GetSiteCollectionsWithUserIDOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the outcome in GetSiteCollectionsWithUserIDCompletedEventArgs for subscribers.
        ''' </summary>
        Private Sub OnGetSiteCollectionsWithUserIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSiteCollectionsWithUserIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSiteCollectionsWithUserIDCompleted(Me, New GetSiteCollectionsWithUserIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Five string parameters. Any empty or Nothing filter is sent exactly as given, and the
        ''' client applies no default.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsFilteredWithUserID", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSiteCollectionsFilteredWithUserID(ByVal sServerURL As String, ByVal sUserID As String, ByVal sFilter As String, ByVal sURLFilter As String, ByVal sFavoriteFilter As String) As System.Xml.XmlNode
            ' The five-element array must keep the order sServerURL, sUserID, sFilter, sURLFilter,
            ' sFavoriteFilter. Swapping two filters in the signature without swapping them here
            ' would send each value under the wrong element.
            Dim results() As Object = Me.Invoke("GetSiteCollectionsFilteredWithUserID", New Object() {sServerURL, sUserID, sFilter, sURLFilter, sFavoriteFilter})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards all five filters with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsFilteredWithUserIDAsync(ByVal sServerURL As String, ByVal sUserID As String, ByVal sFilter As String, ByVal sURLFilter As String, ByVal sFavoriteFilter As String)
            Me.GetSiteCollectionsFilteredWithUserIDAsync(sServerURL, sUserID, sFilter, sURLFilter, sFavoriteFilter, Nothing)
        End Sub
        
        ''' <summary>
        ''' Issues the filtered request asynchronously, with the same argument layout as the
        ''' synchronous call.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionsFilteredWithUserIDAsync(ByVal sServerURL As String, ByVal sUserID As String, ByVal sFilter As String, ByVal sURLFilter As String, ByVal sFavoriteFilter As String, ByVal userState As Object)
            If (Me.GetSiteCollectionsFilteredWithUserIDOperationCompleted Is Nothing) Then
                Me.GetSiteCollectionsFilteredWithUserIDOperationCompleted = AddressOf Me.OnGetSiteCollectionsFilteredWithUserIDOperationCompleted
            End If
            Me.InvokeAsync("GetSiteCollectionsFilteredWithUserID", New Object() {sServerURL, sUserID, sFilter, sURLFilter, sFavoriteFilter}, Me.GetSiteCollectionsFilteredWithUserIDOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetSiteCollectionsFilteredWithUserIDCompleted when a handler is attached.
        ''' </summary>
        Private Sub OnGetSiteCollectionsFilteredWithUserIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSiteCollectionsFilteredWithUserIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetSiteCollectionsFilteredWithUserIDCompleted(Me, New GetSiteCollectionsFilteredWithUserIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes a server URL and one filter string, and returns the result as an XmlNode.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionFavorites", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSiteCollectionFavorites(ByVal sServerURL As String, ByVal sFilter As String) As System.Xml.XmlNode
            ' The argument order is sServerURL, sFilter.
            Dim results() As Object = Me.Invoke("GetSiteCollectionFavorites", New Object() {sServerURL, sFilter})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionFavoritesAsync(ByVal sServerURL As String, ByVal sFilter As String)
            Me.GetSiteCollectionFavoritesAsync(sServerURL, sFilter, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the favorites completion delegate from
        ''' OnGetSiteCollectionFavoritesOperationCompleted, then starts the request.
        ''' </summary>
        Public Overloads Sub GetSiteCollectionFavoritesAsync(ByVal sServerURL As String, ByVal sFilter As String, ByVal userState As Object)
            If (Me.GetSiteCollectionFavoritesOperationCompleted Is Nothing) Then
                Me.GetSiteCollectionFavoritesOperationCompleted = AddressOf Me.OnGetSiteCollectionFavoritesOperationCompleted
            End If
            ' Uses the same two-element argument layout as the synchronous
            ' GetSiteCollectionFavorites call.
            Me.InvokeAsync("GetSiteCollectionFavorites", New Object() {sServerURL, sFilter}, Me.GetSiteCollectionFavoritesOperationCompleted, userState)
        End Sub
        
    End Class
    
End Namespace
