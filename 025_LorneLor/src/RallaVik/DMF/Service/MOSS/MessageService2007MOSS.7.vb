' Acts as a SOAP client for a remote message server, exposing each remote operation as a blocking
' function, a pair of Async overloads and a private completion handler. A blocking call packs its
' arguments into an object array in declaration order, hands them to the inherited Invoke, and
' casts the first returned element to the declared result type. An Async call lazily stores a
' callback delegate in a per-operation field, starts the request through InvokeAsync, and the
' callback later wraps the completion arguments in an operation-specific event args object and
' raises the matching Completed event. The delegate fields and events belong to the instance, so
' overlapping async calls of one operation all report through one event and are told apart only by
' their userState.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace RallaVik.DMF.Service.MOSS
    
    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The first argument is the SOAPAction header value. Literal use with Wrapped style means
        ''' the seven parameters are serialized by schema, without SOAP encoding, as children of one
        ''' element named after the operation in the request namespace, and the reply is unwrapped
        ''' from the response namespace the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetTerms", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTerms(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sTermSetID As String, ByVal sListID As String, ByVal sFilter As String, ByVal sFieldName As String) As System.Xml.XmlNode
            ' Invoke finds this method's SOAP mapping by the name passed here, so the string must
            ' equal the .NET method name; renaming one without the other breaks the call. Values
            ' are bound to parameters by position, so reordering the array sends them under the
            ' wrong element names. The call blocks until the reply arrives and throws on a SOAP
            ' fault or transport failure.
            Dim results() As Object = Me.Invoke("GetTerms", New Object() {sSiteID, sWebID, sServerURL, sTermSetID, sListID, sFilter, sFieldName})
            ' Element 0 holds the return value; further elements would carry ByRef values, and
            ' this signature has none.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as userState, so the completion handler
        ''' receives Nothing in UserState for this call.
        ''' </summary>
        Public Overloads Sub GetTermsAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sTermSetID As String, ByVal sListID As String, ByVal sFilter As String, ByVal sFieldName As String)
            Me.GetTermsAsync(sSiteID, sWebID, sServerURL, sTermSetID, sListID, sFilter, sFieldName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call without blocking; the reply, error or cancellation arrives later only
        ''' through GetTermsCompleted. userState is handed back unchanged in the event args and is
        ''' the value CancelAsync uses to identify this call.
        ''' </summary>
        Public Overloads Sub GetTermsAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sTermSetID As String, ByVal sListID As String, ByVal sFilter As String, ByVal sFieldName As String, ByVal userState As Object)
            ' The callback delegate is built on the first async call and then reused, so every
            ' later GetTerms request shares the same handler.
            If (Me.GetTermsOperationCompleted Is Nothing) Then
                Me.GetTermsOperationCompleted = AddressOf Me.OnGetTermsOperationCompleted
            End If
            ' Uses the same positional array as the blocking call. InvokeAsync calls the stored
            ' delegate when the request finishes, posting it through the synchronization context
            ' current when the call started, so a caller on a UI thread receives the event on that
            ' thread.
            Me.InvokeAsync("GetTerms", New Object() {sSiteID, sWebID, sServerURL, sTermSetID, sListID, sFilter, sFieldName}, Me.GetTermsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the completion object as a plain Object because the delegate passed to
        ''' InvokeAsync has the SendOrPostCallback signature.
        ''' </summary>
        Private Sub OnGetTermsOperationCompleted(ByVal arg As Object)
            ' GetTermsCompletedEvent is the hidden backing field VB creates for the
            ' GetTermsCompleted event; when nobody has subscribed it is Nothing and the completion
            ' is dropped without building event args.
            If (Not (Me.GetTermsCompletedEvent) Is Nothing) Then
                ' The cast is needed because arg is typed only as Object, while the Results,
                ' Error, Cancelled and UserState values used below live on
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is passed whole with the reply in element 0; Error and Cancelled travel
                ' alongside it, so handlers must test both before trusting the outcome.
                RaiseEvent GetTermsCompleted(Me, New GetTermsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetTermSetForIDs", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTermSetForIDs(ByVal sSiteID As String, ByVal sWebID As String, ByVal sListID As String, ByVal sFieldName As String) As System.Xml.XmlNode
            ' Follows the same contract as GetTerms: the literal name must match this method, and
            ' the four identifiers are bound by position as site, web, list, then field.
            Dim results() As Object = Me.Invoke("GetTermSetForIDs", New Object() {sSiteID, sWebID, sListID, sFieldName})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Supplies Nothing as userState and forwards to the full overload.
        ''' </summary>
        Public Overloads Sub GetTermSetForIDsAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sListID As String, ByVal sFieldName As String)
            Me.GetTermSetForIDsAsync(sSiteID, sWebID, sListID, sFieldName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Lazily creates the GetTermSetForIDs callback and starts the request; request failures
        ''' reach the caller in the event's Error rather than being thrown here.
        ''' </summary>
        Public Overloads Sub GetTermSetForIDsAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sListID As String, ByVal sFieldName As String, ByVal userState As Object)
            If (Me.GetTermSetForIDsOperationCompleted Is Nothing) Then
                Me.GetTermSetForIDsOperationCompleted = AddressOf Me.OnGetTermSetForIDsOperationCompleted
            End If
            Me.InvokeAsync("GetTermSetForIDs", New Object() {sSiteID, sWebID, sListID, sFieldName}, Me.GetTermSetForIDsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' With no subscriber the completion is discarded, so a caller that attaches its handler
        ''' after starting the call can miss the event if the request finishes first.
        ''' </summary>
        Private Sub OnGetTermSetForIDsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTermSetForIDsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTermSetForIDsCompleted(Me, New GetTermSetForIDsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' GetTermSet and GetTermSetDetails take identical arguments, so the SOAPAction value and
        ''' the Invoke name are the only things selecting the remote operation; a method copied from
        ''' another must have both strings changed.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetTermSet", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTermSet(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String) As System.Xml.XmlNode
            ' Sends web URL, list name and field name in that order and returns the XmlNode found
            ' in element 0 of the reply.
            Dim results() As Object = Me.Invoke("GetTermSet", New Object() {sWebURL, sListName, sFieldName})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetTermSetAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String)
            Me.GetTermSetAsync(sWebURL, sListName, sFieldName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same lazy delegate setup as the other async starters; the delegate field for this
        ''' operation is separate, so GetTermSet completions never raise another operation's event.
        ''' </summary>
        Public Overloads Sub GetTermSetAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String, ByVal userState As Object)
            If (Me.GetTermSetOperationCompleted Is Nothing) Then
                Me.GetTermSetOperationCompleted = AddressOf Me.OnGetTermSetOperationCompleted
            End If
            Me.InvokeAsync("GetTermSet", New Object() {sWebURL, sListName, sFieldName}, Me.GetTermSetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetTermSetCompleted only when a handler is attached; otherwise the returned term
        ''' set is not surfaced anywhere.
        ''' </summary>
        Private Sub OnGetTermSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTermSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTermSetCompleted(Me, New GetTermSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetTermSetDetails", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTermSetDetails(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String) As System.Xml.XmlNode
            ' Sends the same three values as GetTermSet but under the GetTermSetDetails name, so
            ' the remote side tells the two apart only by operation name and SOAPAction.
            Dim results() As Object = Me.Invoke("GetTermSetDetails", New Object() {sWebURL, sListName, sFieldName})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetTermSetDetailsAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String)
            Me.GetTermSetDetailsAsync(sWebURL, sListName, sFieldName, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState is returned untouched in GetTermSetDetailsCompletedEventArgs; pass a distinct
        ''' object per call when several detail requests may overlap, since they all raise the same
        ''' event.
        ''' </summary>
        Public Overloads Sub GetTermSetDetailsAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String, ByVal userState As Object)
            If (Me.GetTermSetDetailsOperationCompleted Is Nothing) Then
                Me.GetTermSetDetailsOperationCompleted = AddressOf Me.OnGetTermSetDetailsOperationCompleted
            End If
            Me.InvokeAsync("GetTermSetDetails", New Object() {sWebURL, sListName, sFieldName}, Me.GetTermSetDetailsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when InvokeAsync finishes whether the request succeeded, failed or was cancelled;
        ''' all three outcomes go through the same RaiseEvent with the flags copied across.
        ''' </summary>
        Private Sub OnGetTermSetDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTermSetDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTermSetDetailsCompleted(Me, New GetTermSetDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildTerms", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetChildTerms(ByVal sWebURL As String, ByVal sTermSetID As String, ByVal sTermID As String) As System.Xml.XmlNode
            ' Identifies a term by term set ID and term ID and sends both after the web URL; the
            ' array order must stay URL, set ID, term ID to match the parameter list.
            Dim results() As Object = Me.Invoke("GetChildTerms", New Object() {sWebURL, sTermSetID, sTermID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetChildTermsAsync(ByVal sWebURL As String, ByVal sTermSetID As String, ByVal sTermID As String)
            Me.GetChildTermsAsync(sWebURL, sTermSetID, sTermID, Nothing)
        End Sub
        
        ''' <summary>
        ''' The Nothing check is not synchronized, but two threads racing on the first call would
        ''' each assign a delegate to the same handler, so the outcome is the same either way.
        ''' </summary>
        Public Overloads Sub GetChildTermsAsync(ByVal sWebURL As String, ByVal sTermSetID As String, ByVal sTermID As String, ByVal userState As Object)
            If (Me.GetChildTermsOperationCompleted Is Nothing) Then
                Me.GetChildTermsOperationCompleted = AddressOf Me.OnGetChildTermsOperationCompleted
            End If
            Me.InvokeAsync("GetChildTerms", New Object() {sWebURL, sTermSetID, sTermID}, Me.GetChildTermsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the base-class completion into GetChildTermsCompletedEventArgs so subscribers
        ''' see the child-term reply together with the error, cancelled flag and userState of their
        ''' call.
        ''' </summary>
        Private Sub OnGetChildTermsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetChildTermsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetChildTermsCompleted(Me, New GetChildTermsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildTermsFromLocation", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetChildTermsFromLocation(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String, ByVal sTermID As String) As System.Xml.XmlNode
            ' Unlike GetChildTerms, this reaches the term set through a list and field rather than
            ' a term set ID; four values are sent in the order URL, list, field, term.
            Dim results() As Object = Me.Invoke("GetChildTermsFromLocation", New Object() {sWebURL, sListName, sFieldName, sTermID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetChildTermsFromLocationAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String, ByVal sTermID As String)
            Me.GetChildTermsFromLocationAsync(sWebURL, sListName, sFieldName, sTermID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the location-based child term request; completion is reported through
        ''' GetChildTermsFromLocationCompleted.
        ''' </summary>
        Public Overloads Sub GetChildTermsFromLocationAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFieldName As String, ByVal sTermID As String, ByVal userState As Object)
            If (Me.GetChildTermsFromLocationOperationCompleted Is Nothing) Then
                Me.GetChildTermsFromLocationOperationCompleted = AddressOf Me.OnGetChildTermsFromLocationOperationCompleted
            End If
            Me.InvokeAsync("GetChildTermsFromLocation", New Object() {sWebURL, sListName, sFieldName, sTermID}, Me.GetChildTermsFromLocationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same subscriber check and conversion as the other handlers, with the reply still held in
        ''' element 0 of Results.
        ''' </summary>
        Private Sub OnGetChildTermsFromLocationOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetChildTermsFromLocationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetChildTermsFromLocationCompleted(Me, New GetChildTermsFromLocationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetTermSuggestions", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTermSuggestions(ByVal sWebURL As String, ByVal sListName As String, ByVal sFilter As String, ByVal sFieldName As String, ByVal nNumberToReturn As Integer) As System.Xml.XmlNode
            ' nNumberToReturn is written as a schema integer rather than a string; for example 10
            ' is sent as the element text 10. Nothing here limits the returned XmlNode, so any cap
            ' it implies is applied by the remote side.
            Dim results() As Object = Me.Invoke("GetTermSuggestions", New Object() {sWebURL, sListName, sFilter, sFieldName, nNumberToReturn})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetTermSuggestionsAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFilter As String, ByVal sFieldName As String, ByVal nNumberToReturn As Integer)
            Me.GetTermSuggestionsAsync(sWebURL, sListName, sFilter, sFieldName, nNumberToReturn, Nothing)
        End Sub
        
        ''' <summary>
        ''' Forwards the Integer unchanged; boxing it into the Object array does not alter its wire
        ''' type, because the method signature, not the array, defines each parameter's type.
        ''' </summary>
        Public Overloads Sub GetTermSuggestionsAsync(ByVal sWebURL As String, ByVal sListName As String, ByVal sFilter As String, ByVal sFieldName As String, ByVal nNumberToReturn As Integer, ByVal userState As Object)
            If (Me.GetTermSuggestionsOperationCompleted Is Nothing) Then
                Me.GetTermSuggestionsOperationCompleted = AddressOf Me.OnGetTermSuggestionsOperationCompleted
            End If
            Me.InvokeAsync("GetTermSuggestions", New Object() {sWebURL, sListName, sFilter, sFieldName, nNumberToReturn}, Me.GetTermSuggestionsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetTermSuggestionsCompleted with the suggestion reply; callers typing ahead can
        ''' use userState to ignore completions from superseded filters.
        ''' </summary>
        Private Sub OnGetTermSuggestionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTermSuggestionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTermSuggestionsCompleted(Me, New GetTermSuggestionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetMetaDataNavigationNodes", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetMetaDataNavigationNodes(ByVal sSiteID As String, ByVal sWebID As String, ByVal sListID As String) As System.Xml.XmlNode
            ' Takes site, web and list identifiers, like GetTermSetForIDs, and returns the
            ' navigation nodes as a single XmlNode.
            Dim results() As Object = Me.Invoke("GetMetaDataNavigationNodes", New Object() {sSiteID, sWebID, sListID})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetMetaDataNavigationNodesAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sListID As String)
            Me.GetMetaDataNavigationNodesAsync(sSiteID, sWebID, sListID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the navigation node request without blocking; the result is delivered in
        ''' GetMetaDataNavigationNodesCompleted.
        ''' </summary>
        Public Overloads Sub GetMetaDataNavigationNodesAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sListID As String, ByVal userState As Object)
            If (Me.GetMetaDataNavigationNodesOperationCompleted Is Nothing) Then
                Me.GetMetaDataNavigationNodesOperationCompleted = AddressOf Me.OnGetMetaDataNavigationNodesOperationCompleted
            End If
            Me.InvokeAsync("GetMetaDataNavigationNodes", New Object() {sSiteID, sWebID, sListID}, Me.GetMetaDataNavigationNodesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Skips building event args when no handler listens, matching every other completion
        ''' handler in this class.
        ''' </summary>
        Private Sub OnGetMetaDataNavigationNodesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetMetaDataNavigationNodesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetMetaDataNavigationNodesCompleted(Me, New GetMetaDataNavigationNodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Twelve parameters are wrapped in one request element. Only blnIncludeDescendents is
        ''' Boolean, written as xsd:boolean true or false, while page size, sort direction and
        ''' subfolder flag go as free strings that the caller must format as the server expects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetItemsWithMetadataFilter", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetItemsWithMetadataFilter(ByVal url As String, ByVal fileTypes As String, ByVal pageSize As String, ByVal pagingInfo As String, ByVal orderBy As String, ByVal sortAscending As String, ByVal filterTerm As String, ByVal termSetID As String, ByVal blnIncludeDescendents As Boolean, ByVal viewName As String, ByVal showSubFolders As String, ByVal sFieldName As String) As String
            ' All twelve values must appear in signature order; swapping two strings shifts them
            ' onto the wrong elements, and positional binding in Invoke cannot detect that because
            ' both are strings.
            Dim results() As Object = Me.Invoke("GetItemsWithMetadataFilter", New Object() {url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName})
            ' Unlike most operations here the reply is a String, not an XmlNode, so any structure
            ' in it must be parsed by the caller; a Nothing reply converts to Nothing.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetItemsWithMetadataFilterAsync(ByVal url As String, ByVal fileTypes As String, ByVal pageSize As String, ByVal pagingInfo As String, ByVal orderBy As String, ByVal sortAscending As String, ByVal filterTerm As String, ByVal termSetID As String, ByVal blnIncludeDescendents As Boolean, ByVal viewName As String, ByVal showSubFolders As String, ByVal sFieldName As String)
            Me.GetItemsWithMetadataFilterAsync(url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the filtered item query; passing a userState helps match overlapping result pages
        ''' to the request that produced them in GetItemsWithMetadataFilterCompleted.
        ''' </summary>
        Public Overloads Sub GetItemsWithMetadataFilterAsync(ByVal url As String, ByVal fileTypes As String, ByVal pageSize As String, ByVal pagingInfo As String, ByVal orderBy As String, ByVal sortAscending As String, ByVal filterTerm As String, ByVal termSetID As String, ByVal blnIncludeDescendents As Boolean, ByVal viewName As String, ByVal showSubFolders As String, ByVal sFieldName As String, ByVal userState As Object)
            If (Me.GetItemsWithMetadataFilterOperationCompleted Is Nothing) Then
                Me.GetItemsWithMetadataFilterOperationCompleted = AddressOf Me.OnGetItemsWithMetadataFilterOperationCompleted
            End If
            Me.InvokeAsync("GetItemsWithMetadataFilter", New Object() {url, fileTypes, pageSize, pagingInfo, orderBy, sortAscending, filterTerm, termSetID, blnIncludeDescendents, viewName, showSubFolders, sFieldName}, Me.GetItemsWithMetadataFilterOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Hands the String reply to subscribers inside Results, with the same error and
        ''' cancellation flags as every other operation.
        ''' </summary>
        Private Sub OnGetItemsWithMetadataFilterOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetItemsWithMetadataFilterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetItemsWithMetadataFilterCompleted(Me, New GetItemsWithMetadataFilterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetCachedLists", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCachedLists(ByVal sSite As String) As String
            Dim results() As Object = Me.Invoke("GetCachedLists", New Object() {sSite})
            ' The reply is a plain String; CType of Nothing to String yields Nothing instead of
            ' failing, so callers should allow for it.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetCachedListsAsync(ByVal sSite As String)
            Me.GetCachedListsAsync(sSite, Nothing)
        End Sub
        
        ''' <summary>
        ''' Single-argument operation; the site string and userState are the only values carried
        ''' into the async request.
        ''' </summary>
        Public Overloads Sub GetCachedListsAsync(ByVal sSite As String, ByVal userState As Object)
            If (Me.GetCachedListsOperationCompleted Is Nothing) Then
                Me.GetCachedListsOperationCompleted = AddressOf Me.OnGetCachedListsOperationCompleted
            End If
            Me.InvokeAsync("GetCachedLists", New Object() {sSite}, Me.GetCachedListsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetCachedListsCompleted when subscribed, carrying the String reply in Results.
        ''' </summary>
        Private Sub OnGetCachedListsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCachedListsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCachedListsCompleted(Me, New GetCachedListsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidSites", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetValidSites(ByVal sThisServer As String) As System.Xml.XmlNode
            ' The request is sent to this instance's Url with whatever Credentials are set on it,
            ' since the base class applies them to every call.
            Dim results() As Object = Me.Invoke("GetValidSites", New Object() {sThisServer})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetValidSitesAsync(ByVal sThisServer As String)
            Me.GetValidSitesAsync(sThisServer, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the site lookup asynchronously; the completion event shares this instance's Url
        ''' and Credentials with the blocking call.
        ''' </summary>
        Public Overloads Sub GetValidSitesAsync(ByVal sThisServer As String, ByVal userState As Object)
            If (Me.GetValidSitesOperationCompleted Is Nothing) Then
                Me.GetValidSitesOperationCompleted = AddressOf Me.OnGetValidSitesOperationCompleted
            End If
            Me.InvokeAsync("GetValidSites", New Object() {sThisServer}, Me.GetValidSitesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Converts the completion into GetValidSitesCompletedEventArgs for subscribers.
        ''' </summary>
        Private Sub OnGetValidSitesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetValidSitesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetValidSitesCompleted(Me, New GetValidSitesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidSitesWithFormsAuth", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetValidSitesWithFormsAuth(ByVal sThisServer As String, ByVal sUser As String, ByVal sPassword As String) As System.Xml.XmlNode
            ' The user name and password are sent as ordinary message parameters inside the SOAP
            ' body, separate from the Credentials property the base class uses for HTTP
            ' authentication. Order is server, user, password.
            Dim results() As Object = Me.Invoke("GetValidSitesWithFormsAuth", New Object() {sThisServer, sUser, sPassword})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetValidSitesWithFormsAuthAsync(ByVal sThisServer As String, ByVal sUser As String, ByVal sPassword As String)
            Me.GetValidSitesWithFormsAuthAsync(sThisServer, sUser, sPassword, Nothing)
        End Sub
        
        ''' <summary>
        ''' Both credentials are strings, so swapping user and password in the array would still
        ''' serialize and be noticed only by the server's reply.
        ''' </summary>
        Public Overloads Sub GetValidSitesWithFormsAuthAsync(ByVal sThisServer As String, ByVal sUser As String, ByVal sPassword As String, ByVal userState As Object)
            If (Me.GetValidSitesWithFormsAuthOperationCompleted Is Nothing) Then
                Me.GetValidSitesWithFormsAuthOperationCompleted = AddressOf Me.OnGetValidSitesWithFormsAuthOperationCompleted
            End If
            Me.InvokeAsync("GetValidSitesWithFormsAuth", New Object() {sThisServer, sUser, sPassword}, Me.GetValidSitesWithFormsAuthOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Forwards the outcome of the credential-based lookup through
        ''' GetValidSitesWithFormsAuthCompleted.
        ''' </summary>
        Private Sub OnGetValidSitesWithFormsAuthOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetValidSitesWithFormsAuthCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetValidSitesWithFormsAuthCompleted(Me, New GetValidSitesWithFormsAuthCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/AdvancedGetBDCFinders", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedGetBDCFinders(ByVal sLOBInstanceName As String, ByVal sEntity As String) As System.Xml.XmlNode
            ' Sends the instance name then the entity name and returns the finder list as one
            ' XmlNode.
            Dim results() As Object = Me.Invoke("AdvancedGetBDCFinders", New Object() {sLOBInstanceName, sEntity})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub AdvancedGetBDCFindersAsync(ByVal sLOBInstanceName As String, ByVal sEntity As String)
            Me.AdvancedGetBDCFindersAsync(sLOBInstanceName, sEntity, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the finder lookup without blocking; results arrive in
        ''' AdvancedGetBDCFindersCompleted.
        ''' </summary>
        Public Overloads Sub AdvancedGetBDCFindersAsync(ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal userState As Object)
            If (Me.AdvancedGetBDCFindersOperationCompleted Is Nothing) Then
                Me.AdvancedGetBDCFindersOperationCompleted = AddressOf Me.OnAdvancedGetBDCFindersOperationCompleted
            End If
            Me.InvokeAsync("AdvancedGetBDCFinders", New Object() {sLOBInstanceName, sEntity}, Me.AdvancedGetBDCFindersOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same subscriber check and conversion as the other handlers.
        ''' </summary>
        Private Sub OnAdvancedGetBDCFindersOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedGetBDCFindersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedGetBDCFindersCompleted(Me, New AdvancedGetBDCFindersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A DataSet return value is serialized literally with an inline schema followed by the
        ''' data, which the client-side serializer uses to rebuild the tables.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/AdvancedQueryBDC", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedQueryBDC(ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sQueryString As String, ByVal sFieldName As String, ByVal sFinderName As String) As System.Data.DataSet
            ' Five strings in the order instance, entity, query string, field, finder; all are
            ' strings, so an out-of-order array still serializes without error.
            Dim results() As Object = Me.Invoke("AdvancedQueryBDC", New Object() {sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName})
            ' The DataSet is rebuilt from the reply, so changes made to it stay in this process
            ' unless sent back by another call.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdvancedQueryBDCAsync(ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sQueryString As String, ByVal sFieldName As String, ByVal sFinderName As String)
            Me.AdvancedQueryBDCAsync(sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the query asynchronously; the rebuilt DataSet arrives inside Results of
        ''' AdvancedQueryBDCCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub AdvancedQueryBDCAsync(ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sQueryString As String, ByVal sFieldName As String, ByVal sFinderName As String, ByVal userState As Object)
            If (Me.AdvancedQueryBDCOperationCompleted Is Nothing) Then
                Me.AdvancedQueryBDCOperationCompleted = AddressOf Me.OnAdvancedQueryBDCOperationCompleted
            End If
            Me.InvokeAsync("AdvancedQueryBDC", New Object() {sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName}, Me.AdvancedQueryBDCOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Final handler, following the same pattern: subscriber check, cast, then RaiseEvent with
        ''' the DataSet reply carried in Results.
        ''' </summary>
        Private Sub OnAdvancedQueryBDCOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedQueryBDCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedQueryBDCCompleted(Me, New AdvancedQueryBDCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
