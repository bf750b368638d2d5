' Exposes the operations of a SOAP message server as methods on a client proxy derived from
' SoapHttpClientProtocol, covering lists, child webs, folders, change checks and a web-level
' cache. Each operation follows one pattern: a synchronous method packs its arguments into an
' object array in parameter order, calls Invoke with the operation name and casts the first
' element of the returned array to its declared type. A pair of Async overloads starts the same
' request through InvokeAsync, and a private completion handler turns the framework's
' InvokeCompletedEventArgs into an operation-specific event. The per-operation callback delegate
' fields are shared state, filled on the first asynchronous call and reused afterwards. Callers
' must subscribe to the matching Completed event before calling an Async method, because the
' handler drops the outcome when nobody listens.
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
        ''' Overload for callers that never need to match replies to requests; the completion event
        ''' then reports Nothing as UserState.
        ''' </summary>
        Public Sub GetListCompressedAsync(ByVal sListName As String)
            Me.GetListCompressedAsync(sListName, Nothing)
        End Sub

        ''' <summary>
        ''' Starts GetListCompressed without blocking; the reply comes back through the
        ''' GetListCompressedCompleted event rather than a return value. userState is handed back
        ''' untouched in the event arguments so a caller with several requests in flight can tell
        ''' the replies apart; the base class rejects a second pending call that reuses the same
        ''' state object.
        ''' </summary>
        Public Sub GetListCompressedAsync(ByVal sListName As String, ByVal userState As Object)
            ' The callback delegate is created only once per proxy instance, on the first
            ' asynchronous call, and every later GetListCompressed call reuses it.
            If (Me.GetListCompressedOperationCompleted Is Nothing) Then
                Me.GetListCompressedOperationCompleted = AddressOf Me.OnGetListCompressedOperationCompleted
            End If
            ' The operation name must match a SOAP-attributed method of this class, because the
            ' base class looks that method up to find the action, namespaces and parameter layout;
            ' the one-element array puts sListName in that method's single parameter position.
            Me.InvokeAsync("GetListCompressed", New Object() {sListName}, Me.GetListCompressedOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs when the asynchronous call ends, on the synchronization context captured by
        ''' InvokeAsync, so a caller that started the request on a UI thread receives the event on
        ''' that thread.
        ''' </summary>
        Private Sub OnGetListCompressedOperationCompleted(ByVal arg As Object)
            ' GetListCompressedCompletedEvent is the backing field Visual Basic generates for the
            ' GetListCompressedCompleted event; it is Nothing while no handler is attached, and in
            ' that case the result, including any error, is silently discarded.
            If (Not (Me.GetListCompressedCompletedEvent) Is Nothing) Then
                ' The framework passes InvokeCompletedEventArgs through the Object parameter, so
                ' this cast exposes Results, Error, Cancelled and UserState.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failed or cancelled call is reported through Error and Cancelled instead of
                ' being thrown, so handlers need to check those before reading the result.
                RaiseEvent GetListCompressedCompleted(Me, New GetListCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Document/literal with wrapped parameters: the request is one element named after the
        ''' operation in the server's message namespace, holding one child element per parameter,
        ''' and the response is unwrapped the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetList", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetList(ByVal sListName As String) As String
            ' Blocks until the server replies; a SOAP fault or transport failure surfaces as an
            ' exception thrown from Invoke, not as a return value.
            Dim results() As Object = Me.Invoke("GetList", New Object() {sListName})
            ' Invoke returns the response's out values with the return value first, so element
            ' zero holds the list text; a reply with no value yields Nothing.
            Return CType(results(0), String)
        End Function

        ''' <summary>
        ''' Starts GetList with no caller state; completion is reported through GetListCompleted.
        ''' </summary>
        Public Sub GetListAsync(ByVal sListName As String)
            Me.GetListAsync(sListName, Nothing)
        End Sub

        ''' <summary>
        ''' Asynchronous counterpart of GetList; the string result arrives in
        ''' GetListCompletedEventArgs instead of being returned.
        ''' </summary>
        Public Sub GetListAsync(ByVal sListName As String, ByVal userState As Object)
            ' Builds the GetList callback only when it has not been created yet, so concurrent
            ' calls share one delegate.
            If (Me.GetListOperationCompleted Is Nothing) Then
                Me.GetListOperationCompleted = AddressOf Me.OnGetListOperationCompleted
            End If
            ' Uses the same single-slot array layout as GetList, so both paths send an identical
            ' SOAP request.
            Me.InvokeAsync("GetList", New Object() {sListName}, Me.GetListOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Completion callback for GetListAsync, invoked by the base class through
        ''' GetListOperationCompleted.
        ''' </summary>
        Private Sub OnGetListOperationCompleted(ByVal arg As Object)
            ' With no subscriber to GetListCompleted, the reply and any error are dropped here.
            If (Not (Me.GetListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments receive the whole Results array together with the error, the
                ' cancel flag and the caller's state object.
                RaiseEvent GetListCompleted(Me, New GetListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The return attribute marks the byte array as base64Binary, so the payload travels as
        ''' base64 text inside the response element and the serializer decodes it back to bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildrenOfCurrentWebCompressed", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetChildrenOfCurrentWebCompressed(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Three identifiers go in parameter order, site, web, then server URL; swapping
            ' positions in the array would send each value under the wrong element name.
            Dim results() As Object = Me.Invoke("GetChildrenOfCurrentWebCompressed", New Object() {sSiteID, sWebID, sServerURL})
            ' Element zero is the decoded byte array; callers receive raw bytes and must interpret
            ' them, unlike GetChildrenOfCurrentWeb, which returns an XML node for the same three
            ' inputs.
            Return CType(results(0), Byte())
        End Function

        ''' <summary>
        ''' Starts the byte-array variant with Nothing as state.
        ''' </summary>
        Public Sub GetChildrenOfCurrentWebCompressedAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
            Me.GetChildrenOfCurrentWebCompressedAsync(sSiteID, sWebID, sServerURL, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking form of GetChildrenOfCurrentWebCompressed; the bytes are delivered in
        ''' GetChildrenOfCurrentWebCompressedCompletedEventArgs.
        ''' </summary>
        Public Sub GetChildrenOfCurrentWebCompressedAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal userState As Object)
            ' Lazy one-time creation of the completion delegate, shared by all later calls of this
            ' operation.
            If (Me.GetChildrenOfCurrentWebCompressedOperationCompleted Is Nothing) Then
                Me.GetChildrenOfCurrentWebCompressedOperationCompleted = AddressOf Me.OnGetChildrenOfCurrentWebCompressedOperationCompleted
            End If
            ' The array mirrors the synchronous method's argument order exactly, which the base
            ' class relies on when it serializes the request.
            Me.InvokeAsync("GetChildrenOfCurrentWebCompressed", New Object() {sSiteID, sWebID, sServerURL}, Me.GetChildrenOfCurrentWebCompressedOperationCompleted, userState)
        End Sub

        Private Sub OnGetChildrenOfCurrentWebCompressedOperationCompleted(ByVal arg As Object)
            ' Skips raising the event entirely when nothing is subscribed.
            If (Not (Me.GetChildrenOfCurrentWebCompressedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the raw results so subscribers get a typed view of the returned bytes.
                RaiseEvent GetChildrenOfCurrentWebCompressedCompleted(Me, New GetChildrenOfCurrentWebCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends the web's site, web and server URL plus a change token and returns the Integer the
        ''' server computes from them.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/CheckWebChanges", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function CheckWebChanges(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal changeToken As String) As Integer
            ' changeToken sits in the fourth slot, matching its place in the signature.
            Dim results() As Object = Me.Invoke("CheckWebChanges", New Object() {sSiteID, sWebID, sServerURL, changeToken})
            ' Converting Object to Integer turns a Nothing result into 0, so an empty reply cannot
            ' be told apart from a genuine zero.
            Return CType(results(0), Integer)
        End Function

        ''' <summary>
        ''' Starts CheckWebChanges with no caller state.
        ''' </summary>
        Public Sub CheckWebChangesAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal changeToken As String)
            Me.CheckWebChangesAsync(sSiteID, sWebID, sServerURL, changeToken, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking CheckWebChanges; the Integer result is delivered through
        ''' CheckWebChangesCompleted.
        ''' </summary>
        Public Sub CheckWebChangesAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal changeToken As String, ByVal userState As Object)
            ' Creates the callback delegate only the first time it is needed.
            If (Me.CheckWebChangesOperationCompleted Is Nothing) Then
                Me.CheckWebChangesOperationCompleted = AddressOf Me.OnCheckWebChangesOperationCompleted
            End If
            ' Same four-slot layout as the synchronous method: site, web, server URL, token.
            Me.InvokeAsync("CheckWebChanges", New Object() {sSiteID, sWebID, sServerURL, changeToken}, Me.CheckWebChangesOperationCompleted, userState)
        End Sub

        Private Sub OnCheckWebChangesOperationCompleted(ByVal arg As Object)
            ' No subscriber means the result is thrown away.
            If (Not (Me.CheckWebChangesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the unprocessed result array to the event arguments with error, cancel
                ' flag and state.
                RaiseEvent CheckWebChangesCompleted(Me, New CheckWebChangesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same three inputs as the compressed variant, but the response body is returned as an
        ''' XmlNode instead of base64 bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildrenOfCurrentWeb", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetChildrenOfCurrentWeb(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String) As System.Xml.XmlNode
            ' Three-slot array in parameter order: site, web, server URL.
            Dim results() As Object = Me.Invoke("GetChildrenOfCurrentWeb", New Object() {sSiteID, sWebID, sServerURL})
            ' The serializer hands back the response content as a node that the caller navigates
            ' directly.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetChildrenOfCurrentWeb with Nothing as state.
        ''' </summary>
        Public Sub GetChildrenOfCurrentWebAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
            Me.GetChildrenOfCurrentWebAsync(sSiteID, sWebID, sServerURL, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking GetChildrenOfCurrentWeb; the node arrives in
        ''' GetChildrenOfCurrentWebCompletedEventArgs.
        ''' </summary>
        Public Sub GetChildrenOfCurrentWebAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal userState As Object)
            ' One-time creation of the shared completion delegate.
            If (Me.GetChildrenOfCurrentWebOperationCompleted Is Nothing) Then
                Me.GetChildrenOfCurrentWebOperationCompleted = AddressOf Me.OnGetChildrenOfCurrentWebOperationCompleted
            End If
            ' Argument layout identical to the synchronous call.
            Me.InvokeAsync("GetChildrenOfCurrentWeb", New Object() {sSiteID, sWebID, sServerURL}, Me.GetChildrenOfCurrentWebOperationCompleted, userState)
        End Sub

        Private Sub OnGetChildrenOfCurrentWebOperationCompleted(ByVal arg As Object)
            ' Outcome is discarded when no handler is attached.
            If (Not (Me.GetChildrenOfCurrentWebCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the typed event carrying the result array, error, cancel flag and state.
                RaiseEvent GetChildrenOfCurrentWebCompleted(Me, New GetChildrenOfCurrentWebCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Six identifiers locate the folder, site, web, document library, then folder URL, folder
        ''' GUID and folder ID; each becomes a child element in that order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFolders", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetFolders(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String) As System.Xml.XmlNode
            ' Array positions zero to five follow the parameter list; the filtered, test and
            ' user-ID variants below reuse this prefix.
            Dim results() As Object = Me.Invoke("GetFolders", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID})
            ' Element zero is the folder data as an XML node.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetFolders with no caller state.
        ''' </summary>
        Public Sub GetFoldersAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String)
            Me.GetFoldersAsync(sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking GetFolders; the node is delivered through GetFoldersCompleted.
        ''' </summary>
        Public Sub GetFoldersAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal userState As Object)
            ' The delegate is created on first use and reused for every later GetFolders request.
            If (Me.GetFoldersOperationCompleted Is Nothing) Then
                Me.GetFoldersOperationCompleted = AddressOf Me.OnGetFoldersOperationCompleted
            End If
            ' Six-slot array identical to the synchronous call.
            Me.InvokeAsync("GetFolders", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID}, Me.GetFoldersOperationCompleted, userState)
        End Sub

        Private Sub OnGetFoldersOperationCompleted(ByVal arg As Object)
            ' Drops the outcome if GetFoldersCompleted has no handlers.
            If (Not (Me.GetFoldersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Builds the typed arguments from the completed invocation.
                RaiseEvent GetFoldersCompleted(Me, New GetFoldersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Extends the GetFolders argument list with two trailing filters, sFilter and sURLFilter,
        ''' for eight parameters in all.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFoldersFiltered", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetFoldersFiltered(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal sFilter As String, ByVal sURLFilter As String) As System.Xml.XmlNode
            ' Example layout: slots 0 to 5 hold the same folder identifiers as GetFolders, slot 6
            ' holds sFilter and slot 7 holds sURLFilter; moving either filter would send it under
            ' the wrong parameter name.
            Dim results() As Object = Me.Invoke("GetFoldersFiltered", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sFilter, sURLFilter})
            ' The filtered folder data comes back as an XML node in element zero.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetFoldersFiltered with no caller state.
        ''' </summary>
        Public Sub GetFoldersFilteredAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal sFilter As String, ByVal sURLFilter As String)
            Me.GetFoldersFilteredAsync(sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sFilter, sURLFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking GetFoldersFiltered; the eight arguments are sent exactly as in the
        ''' synchronous form.
        ''' </summary>
        Public Sub GetFoldersFilteredAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal sFilter As String, ByVal sURLFilter As String, ByVal userState As Object)
            ' Completion delegate created once and shared.
            If (Me.GetFoldersFilteredOperationCompleted Is Nothing) Then
                Me.GetFoldersFilteredOperationCompleted = AddressOf Me.OnGetFoldersFilteredOperationCompleted
            End If
            ' Eight-slot array in the same order as the synchronous method.
            Me.InvokeAsync("GetFoldersFiltered", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sFilter, sURLFilter}, Me.GetFoldersFilteredOperationCompleted, userState)
        End Sub

        Private Sub OnGetFoldersFilteredOperationCompleted(ByVal arg As Object)
            ' Nothing is raised when no handler is subscribed.
            If (Not (Me.GetFoldersFilteredCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Delivers the result array, error, cancel flag and state through
                ' GetFoldersFilteredCompletedEventArgs.
                RaiseEvent GetFoldersFilteredCompleted(Me, New GetFoldersFilteredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes exactly the GetFolders argument list but carries its own SOAP action, so the
        ''' server dispatches it as a separate operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFoldersTest", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetFoldersTest(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String) As System.Xml.XmlNode
            ' Same six-slot layout as GetFolders.
            Dim results() As Object = Me.Invoke("GetFoldersTest", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID})
            ' Returns the reply's first out value as an XML node.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetFoldersTest with no caller state.
        ''' </summary>
        Public Sub GetFoldersTestAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String)
            Me.GetFoldersTestAsync(sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking GetFoldersTest, reported through GetFoldersTestCompleted.
        ''' </summary>
        Public Sub GetFoldersTestAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal userState As Object)
            ' Delegate built on first use only.
            If (Me.GetFoldersTestOperationCompleted Is Nothing) Then
                Me.GetFoldersTestOperationCompleted = AddressOf Me.OnGetFoldersTestOperationCompleted
            End If
            ' Array matches the synchronous method's order.
            Me.InvokeAsync("GetFoldersTest", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID}, Me.GetFoldersTestOperationCompleted, userState)
        End Sub

        Private Sub OnGetFoldersTestOperationCompleted(ByVal arg As Object)
            ' No subscriber, no event.
            If (Not (Me.GetFoldersTestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the invocation outcome in GetFoldersTestCompletedEventArgs.
                RaiseEvent GetFoldersTestCompleted(Me, New GetFoldersTestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Appends sUserID as a seventh argument after the six folder identifiers used by
        ''' GetFolders.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetFoldersWithUserID", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetFoldersWithUserID(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal sUserID As String) As System.Xml.XmlNode
            ' sUserID occupies slot 6, after the folder ID in slot 5.
            Dim results() As Object = Me.Invoke("GetFoldersWithUserID", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sUserID})
            ' The folder data for that user comes back as an XML node.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetFoldersWithUserID with no caller state.
        ''' </summary>
        Public Sub GetFoldersWithUserIDAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal sUserID As String)
            Me.GetFoldersWithUserIDAsync(sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sUserID, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking GetFoldersWithUserID; the node is delivered through
        ''' GetFoldersWithUserIDCompleted.
        ''' </summary>
        Public Sub GetFoldersWithUserIDAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderURL As String, ByVal sFolderGuid As String, ByVal sFolderID As String, ByVal sUserID As String, ByVal userState As Object)
            ' Creates the callback delegate only once.
            If (Me.GetFoldersWithUserIDOperationCompleted Is Nothing) Then
                Me.GetFoldersWithUserIDOperationCompleted = AddressOf Me.OnGetFoldersWithUserIDOperationCompleted
            End If
            ' Seven-slot array identical to the synchronous call.
            Me.InvokeAsync("GetFoldersWithUserID", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderURL, sFolderGuid, sFolderID, sUserID}, Me.GetFoldersWithUserIDOperationCompleted, userState)
        End Sub

        Private Sub OnGetFoldersWithUserIDOperationCompleted(ByVal arg As Object)
            ' The result is dropped when nothing is listening.
            If (Not (Me.GetFoldersWithUserIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises the typed completion event with results, error, cancel flag and state.
                RaiseEvent GetFoldersWithUserIDCompleted(Me, New GetFoldersWithUserIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Has no return value: the Invoke result is ignored, and normal completion only means the
        ''' server answered without a fault.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ClearWebCache", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub ClearWebCache(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
            ' Three-slot array of site, web and server URL; a fault still throws from Invoke even
            ' though nothing is returned.
            Me.Invoke("ClearWebCache", New Object() {sSiteID, sWebID, sServerURL})
        End Sub

        ''' <summary>
        ''' Starts ClearWebCache with no caller state.
        ''' </summary>
        Public Sub ClearWebCacheAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
            Me.ClearWebCacheAsync(sSiteID, sWebID, sServerURL, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking ClearWebCache; completion is signalled through ClearWebCacheCompleted.
        ''' </summary>
        Public Sub ClearWebCacheAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal userState As Object)
            ' Delegate created lazily and reused.
            If (Me.ClearWebCacheOperationCompleted Is Nothing) Then
                Me.ClearWebCacheOperationCompleted = AddressOf Me.OnClearWebCacheOperationCompleted
            End If
            ' Same argument layout as the synchronous call.
            Me.InvokeAsync("ClearWebCache", New Object() {sSiteID, sWebID, sServerURL}, Me.ClearWebCacheOperationCompleted, userState)
        End Sub

        Private Sub OnClearWebCacheOperationCompleted(ByVal arg As Object)
            ' Skips the event when no handler is attached, so an error from this call would go
            ' unnoticed.
            If (Not (Me.ClearWebCacheCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' There is no result to carry, so the plain AsyncCompletedEventArgs from
                ' System.ComponentModel is raised with only the error, cancel flag and state.
                RaiseEvent ClearWebCacheCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same arguments and shape as ClearWebCache under its own SOAP action; the proxy imposes
        ''' no order between the two, so a caller wanting clear-then-fill must wait for one to
        ''' complete before starting the other.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/FillWebCache", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub FillWebCache(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
            ' Return payload is empty, so the Invoke result is discarded.
            Me.Invoke("FillWebCache", New Object() {sSiteID, sWebID, sServerURL})
        End Sub

        ''' <summary>
        ''' Starts FillWebCache with no caller state.
        ''' </summary>
        Public Sub FillWebCacheAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
            Me.FillWebCacheAsync(sSiteID, sWebID, sServerURL, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking FillWebCache, reported through FillWebCacheCompleted.
        ''' </summary>
        Public Sub FillWebCacheAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal userState As Object)
            ' Delegate created once per proxy.
            If (Me.FillWebCacheOperationCompleted Is Nothing) Then
                Me.FillWebCacheOperationCompleted = AddressOf Me.OnFillWebCacheOperationCompleted
            End If
            ' Three-slot array matching the synchronous form.
            Me.InvokeAsync("FillWebCache", New Object() {sSiteID, sWebID, sServerURL}, Me.FillWebCacheOperationCompleted, userState)
        End Sub

        Private Sub OnFillWebCacheOperationCompleted(ByVal arg As Object)
            ' Outcome dropped when unsubscribed.
            If (Not (Me.FillWebCacheCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Like ClearWebCache, reports only error, cancel flag and state, because the
                ' operation returns nothing.
                RaiseEvent FillWebCacheCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Adds a text filter and a URL filter to the three web identifiers used by
        ''' GetChildrenOfCurrentWeb.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildrenOfCurrentWebFiltered", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetChildrenOfCurrentWebFiltered(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sFilterText As String, ByVal sURLFilter As String) As System.Xml.XmlNode
            ' Example layout: slots 0 to 2 are site, web and server URL, slot 3 is sFilterText and
            ' slot 4 is sURLFilter.
            Dim results() As Object = Me.Invoke("GetChildrenOfCurrentWebFiltered", New Object() {sSiteID, sWebID, sServerURL, sFilterText, sURLFilter})
            ' The filtered children are returned as an XML node.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetChildrenOfCurrentWebFiltered with no caller state.
        ''' </summary>
        Public Sub GetChildrenOfCurrentWebFilteredAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sFilterText As String, ByVal sURLFilter As String)
            Me.GetChildrenOfCurrentWebFilteredAsync(sSiteID, sWebID, sServerURL, sFilterText, sURLFilter, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking filtered variant; the node is delivered through
        ''' GetChildrenOfCurrentWebFilteredCompleted.
        ''' </summary>
        Public Sub GetChildrenOfCurrentWebFilteredAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sFilterText As String, ByVal sURLFilter As String, ByVal userState As Object)
            ' Delegate built on first use.
            If (Me.GetChildrenOfCurrentWebFilteredOperationCompleted Is Nothing) Then
                Me.GetChildrenOfCurrentWebFilteredOperationCompleted = AddressOf Me.OnGetChildrenOfCurrentWebFilteredOperationCompleted
            End If
            ' Five-slot array in the synchronous method's order.
            Me.InvokeAsync("GetChildrenOfCurrentWebFiltered", New Object() {sSiteID, sWebID, sServerURL, sFilterText, sURLFilter}, Me.GetChildrenOfCurrentWebFilteredOperationCompleted, userState)
        End Sub

        Private Sub OnGetChildrenOfCurrentWebFilteredOperationCompleted(ByVal arg As Object)
            ' No handler means the result is lost.
            If (Not (Me.GetChildrenOfCurrentWebFilteredCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the invocation outcome on in the typed event arguments.
                RaiseEvent GetChildrenOfCurrentWebFilteredCompleted(Me, New GetChildrenOfCurrentWebFilteredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes the same four inputs as CheckWebChanges, with the last change token in the fourth
        ''' position, but returns an XmlNode rather than an Integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetWebChanges", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetWebChanges(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sLastChangeToken As String) As System.Xml.XmlNode
            ' sLastChangeToken fills slot 3 after the three web identifiers.
            Dim results() As Object = Me.Invoke("GetWebChanges", New Object() {sSiteID, sWebID, sServerURL, sLastChangeToken})
            ' Element zero is the change data as an XML node.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        ''' <summary>
        ''' Starts GetWebChanges with no caller state.
        ''' </summary>
        Public Sub GetWebChangesAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sLastChangeToken As String)
            Me.GetWebChangesAsync(sSiteID, sWebID, sServerURL, sLastChangeToken, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking GetWebChanges, reported through GetWebChangesCompleted.
        ''' </summary>
        Public Sub GetWebChangesAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal sLastChangeToken As String, ByVal userState As Object)
            ' One-time creation of the completion delegate.
            If (Me.GetWebChangesOperationCompleted Is Nothing) Then
                Me.GetWebChangesOperationCompleted = AddressOf Me.OnGetWebChangesOperationCompleted
            End If
            ' Four-slot array matching the synchronous call.
            Me.InvokeAsync("GetWebChanges", New Object() {sSiteID, sWebID, sServerURL, sLastChangeToken}, Me.GetWebChangesOperationCompleted, userState)
        End Sub

        Private Sub OnGetWebChangesOperationCompleted(ByVal arg As Object)
            ' Skips raising when nobody is subscribed.
            If (Not (Me.GetWebChangesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Delivers results, error, cancel flag and state in
                ' GetWebChangesCompletedEventArgs.
                RaiseEvent GetWebChangesCompleted(Me, New GetWebChangesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Creates a folder named sFolderName in the given document library and returns the
        ''' server's Boolean answer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/CreateFolder", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function CreateFolder(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderName As String) As Boolean
            ' Slot 3 carries the folder name after site, web and library.
            Dim results() As Object = Me.Invoke("CreateFolder", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderName})
            ' Converting Object to Boolean turns a Nothing result into False, so an empty reply
            ' reads the same as a refusal.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Starts CreateFolder with no caller state.
        ''' </summary>
        Public Sub CreateFolderAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderName As String)
            Me.CreateFolderAsync(sSiteID, sWebID, sDocumentLibraryID, sFolderName, Nothing)
        End Sub

        ''' <summary>
        ''' Non-blocking CreateFolder; the Boolean arrives through CreateFolderCompleted.
        ''' </summary>
        Public Sub CreateFolderAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderName As String, ByVal userState As Object)
            ' Delegate created lazily and reused for later CreateFolder calls.
            If (Me.CreateFolderOperationCompleted Is Nothing) Then
                Me.CreateFolderOperationCompleted = AddressOf Me.OnCreateFolderOperationCompleted
            End If
            ' Same four-slot layout as the synchronous method.
            Me.InvokeAsync("CreateFolder", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderName}, Me.CreateFolderOperationCompleted, userState)
        End Sub

        Private Sub OnCreateFolderOperationCompleted(ByVal arg As Object)
            ' The outcome is dropped if no handler is attached.
            If (Not (Me.CreateFolderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the completed invocation in CreateFolderCompletedEventArgs.
                RaiseEvent CreateFolderCompleted(Me, New CreateFolderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Differs from CreateFolder by a folder GUID inserted before the name, so sFolderName
        ''' moves from the fourth to the fifth array slot.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/CreateInnerFolder", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function CreateInnerFolder(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderGuid As String, ByVal sFolderName As String) As Boolean
            ' Example layout: slots 0 to 2 are site, web and library, slot 3 is sFolderGuid and
            ' slot 4 is sFolderName.
            Dim results() As Object = Me.Invoke("CreateInnerFolder", New Object() {sSiteID, sWebID, sDocumentLibraryID, sFolderGuid, sFolderName})
            ' A Nothing result converts to False, as in CreateFolder.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Starts CreateInnerFolder without blocking and with no caller state.
        ''' </summary>
        Public Sub CreateInnerFolderAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sDocumentLibraryID As String, ByVal sFolderGuid As String, ByVal sFolderName As String)
            ' Forwards to the overload that accepts userState, passing Nothing.
            Me.CreateInnerFolderAsync(sSiteID, sWebID, sDocumentLibraryID, sFolderGuid, sFolderName, Nothing)
        End Sub

    End Class

End Namespace
