Namespace RallaVik.DMF.Service.MOSS
Partial Public Class MessageService2007MOSS
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    '''<remarks/>
    Private Sub OnGetSiteCollectionFavoritesOperationCompleted(ByVal arg As Object)
        ' This reads the backing field of the event, which is Nothing while no handler is
        ' attached. In that case the result is dropped, along with any error in invokeArgs.Error,
        ' so a failed async call with no subscriber goes unnoticed.
        If (Not (Me.GetSiteCollectionFavoritesCompletedEvent) Is Nothing) Then
            ' The cast relies on the base class passing an InvokeCompletedEventArgs as the single
            ' Object argument of the completion delegate. If any other kind of object reaches this
            ' method, CType throws InvalidCastException.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The four values are copied one by one into this operation's own event args. A
            ' handler can then compare UserState with the value it gave when it started the call.
            ' It should check Error and Cancelled before it reads any result.
            RaiseEvent GetSiteCollectionFavoritesCompleted(Me, New GetSiteCollectionFavoritesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsFilteredComp" & _
        "ressed", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetSiteCollectionsFilteredCompressed(ByVal sServerURL As String, ByVal sFilter As String, ByVal sURLFilter As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        ' Invoke looks the operation up by this string, which must stay equal to the name of this
        ' function. Renaming the function without changing the string makes the call fail at run
        ' time. The values in the array are matched to the function's parameters by position, so
        ' their order must follow the signature.
        Dim results() As Object = Me.Invoke("GetSiteCollectionsFilteredCompressed", New Object() {sServerURL, sFilter, sURLFilter})
        ' If the response carries no value, the cast yields Nothing rather than an empty array, so
        ' callers must test for Nothing before reading the length. Decompressing the bytes is left
        ' to the caller.
        Return CType(results(0), Byte())
    End Function

    '''<remarks/>
    Public Overloads Sub GetSiteCollectionsFilteredCompressedAsync(ByVal sServerURL As String, ByVal sFilter As String, ByVal sURLFilter As String)
        ' This passes Nothing as userState, so results from several calls made through this
        ' overload cannot be told apart in the completed event.
        Me.GetSiteCollectionsFilteredCompressedAsync(sServerURL, sFilter, sURLFilter, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetSiteCollectionsFilteredCompressedAsync(ByVal sServerURL As String, ByVal sFilter As String, ByVal sURLFilter As String, ByVal userState As Object)
        If (Me.GetSiteCollectionsFilteredCompressedOperationCompleted Is Nothing) Then
            ' One delegate per operation is created on first use and then reused. Every pending
            ' call of this operation shares it, and only userState tells their results apart.
            Me.GetSiteCollectionsFilteredCompressedOperationCompleted = AddressOf Me.OnGetSiteCollectionsFilteredCompressedOperationCompleted
        End If
        ' The async call reuses the metadata of the synchronous method named here, so that method
        ' must stay in the class even if only the async form is used.
        Me.InvokeAsync("GetSiteCollectionsFilteredCompressed", New Object() {sServerURL, sFilter, sURLFilter}, Me.GetSiteCollectionsFilteredCompressedOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' This runs once for each finished call of GetSiteCollectionsFilteredCompressedAsync, whether
    ''' the call succeeded, failed or was cancelled. A failure is never thrown here; it arrives only
    ''' in invokeArgs.Error.
    ''' </summary>
    Private Sub OnGetSiteCollectionsFilteredCompressedOperationCompleted(ByVal arg As Object)
        ' The test reads the event's handler field at completion time, not when the call started.
        ' A handler attached while a call is still in flight therefore still gets that call's
        ' result, as long as it is attached before this line runs.
        If (Not (Me.GetSiteCollectionsFilteredCompressedCompletedEvent) Is Nothing) Then
            ' The base class raises this callback through the synchronization context captured
            ' when the call started, so in a UI application the handlers run on that thread.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The Results array is handed on unchanged. Its first element holds the same Byte
            ' array, or Nothing, that the synchronous GetSiteCollectionsFilteredCompressed would
            ' have returned for the same reply.
            RaiseEvent GetSiteCollectionsFilteredCompressedCompleted(Me, New GetSiteCollectionsFilteredCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsFiltered", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetSiteCollectionsFiltered(ByVal sServerURL As String, ByVal sFilter As String, ByVal sURLFilter As String) As System.Xml.XmlNode
        ' Unlike the async forms, the synchronous call throws on failure. A SOAP fault from the
        ' service comes out as a SoapException, and a network error or timeout as a WebException,
        ' so callers need a Try block rather than a test of the return value.
        Dim results() As Object = Me.Invoke("GetSiteCollectionsFiltered", New Object() {sServerURL, sFilter, sURLFilter})
        ' The node belongs to a document built while reading the response. To append it into
        ' another XmlDocument, first bring it across with that document's ImportNode.
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub GetSiteCollectionsFilteredAsync(ByVal sServerURL As String, ByVal sFilter As String, ByVal sURLFilter As String)
        ' Because userState is Nothing, several calls started this way can be pending at the same
        ' time. The base class asks for a unique value only when a userState is actually supplied.
        Me.GetSiteCollectionsFilteredAsync(sServerURL, sFilter, sURLFilter, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetSiteCollectionsFilteredAsync(ByVal sServerURL As String, ByVal sFilter As String, ByVal sURLFilter As String, ByVal userState As Object)
        If (Me.GetSiteCollectionsFilteredOperationCompleted Is Nothing) Then
            Me.GetSiteCollectionsFilteredOperationCompleted = AddressOf Me.OnGetSiteCollectionsFilteredOperationCompleted
        End If
        ' The arguments are copied into a new array at this moment. Reassigning the caller's
        ' string variables after the call has started does not change what is sent, because String
        ' values cannot be changed in place.
        Me.InvokeAsync("GetSiteCollectionsFiltered", New Object() {sServerURL, sFilter, sURLFilter}, Me.GetSiteCollectionsFilteredOperationCompleted, userState)
    End Sub

    Private Sub OnGetSiteCollectionsFilteredOperationCompleted(ByVal arg As Object)
        ' The handler field stays Nothing until the first AddHandler. Attach the handler before
        ' starting the call, because results that finish earlier are not queued for handlers that
        ' arrive later.
        If (Not (Me.GetSiteCollectionsFilteredCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetSiteCollectionsFilteredCompleted(Me, New GetSiteCollectionsFilteredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetColleagues", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [GetColleagues](ByVal sThisServer As String) As System.Xml.XmlNode
        ' The array always holds one slot for sThisServer, even when that value is Nothing, so its
        ' length matches the single parameter that GetColleagues declares.
        Dim results() As Object = Me.Invoke("GetColleagues", New Object() {sThisServer})
        ' results(0) is the deserialized return element. When the reply has no such element the
        ' result is Nothing, so test it before walking its child nodes.
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub [GetColleaguesAsync](ByVal sThisServer As String)
        ' The brackets only escape the identifier and do not change which overload is chosen. This
        ' call binds to the two-argument overload below, just as an unbracketed call would.
        Me.[GetColleaguesAsync](sThisServer, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub [GetColleaguesAsync](ByVal sThisServer As String, ByVal userState As Object)
        If (Me.[GetColleaguesOperationCompleted] Is Nothing) Then
            Me.[GetColleaguesOperationCompleted] = AddressOf Me.[OnGetColleaguesOperationCompleted]
        End If
        ' userState is also the key CancelAsync uses to cancel this call. A cancelled call
        ' completes with invokeArgs.Cancelled set.
        Me.InvokeAsync("GetColleagues", New Object() {sThisServer}, Me.[GetColleaguesOperationCompleted], userState)
    End Sub

    Private Sub OnGetColleaguesOperationCompleted(ByVal arg As Object)
        ' VB keeps an event's handlers in a field named after the event with Event appended.
        ' GetColleaguesCompletedEvent is therefore the list for GetColleaguesCompleted and is
        ' Nothing when that list is empty.
        If (Not (Me.GetColleaguesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The reply reaches handlers only through this event. The async form returns no value
            ' to the code that started the call.
            RaiseEvent GetColleaguesCompleted(Me, New GetColleaguesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/QueryBDC", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [QueryBDC](ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sQueryString As String, ByVal sFieldName As String, ByVal sFinderName As String) As System.Data.DataSet
        ' The five values are matched to the service's parameters by position. All of them are
        ' String, so swapping sFieldName and sFinderName still compiles, but each value then goes
        ' out under the other's element name.
        Dim results() As Object = Me.Invoke("QueryBDC", New Object() {sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName})
        ' The DataSet is rebuilt on the client from the XML in the response. If the response has
        ' no value, the cast returns Nothing.
        Return CType(results(0), System.Data.DataSet)
    End Function

    '''<remarks/>
    Public Overloads Sub [QueryBDCAsync](ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sQueryString As String, ByVal sFieldName As String, ByVal sFinderName As String)
        ' This forwards with userState Nothing, so a QueryBDCCompleted handler sees UserState as
        ' Nothing for every call started through this overload.
        Me.[QueryBDCAsync](sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub [QueryBDCAsync](ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sQueryString As String, ByVal sFieldName As String, ByVal sFinderName As String, ByVal userState As Object)
        If (Me.[QueryBDCOperationCompleted] Is Nothing) Then
            Me.[QueryBDCOperationCompleted] = AddressOf Me.[OnQueryBDCOperationCompleted]
        End If
        ' The argument order here must stay the same as in the synchronous QueryBDC, because both
        ' forms describe the same request.
        Me.InvokeAsync("QueryBDC", New Object() {sLOBInstanceName, sEntity, sQueryString, sFieldName, sFinderName}, Me.[QueryBDCOperationCompleted], userState)
    End Sub

    Private Sub OnQueryBDCOperationCompleted(ByVal arg As Object)
        If (Not (Me.QueryBDCCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent QueryBDCCompleted(Me, New QueryBDCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/UploadFile", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [UploadFile](<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal FileData() As Byte, ByVal sListName As String, ByVal xmlPropertyUpdates As System.Xml.XmlNode, ByVal sFolderURL As String, ByVal sFileURL As String, ByVal blnCompression As Boolean) As System.Xml.XmlNode
        ' FileData travels as base64 text, which takes four characters for every three bytes, so a
        ' 3,000,000 byte file becomes 4,000,000 characters in the request body. The synchronous
        ' call blocks until the whole request is sent and the reply is read, within the Timeout of
        ' the base class.
        Dim results() As Object = Me.Invoke("UploadFile", New Object() {FileData, sListName, xmlPropertyUpdates, sFolderURL, sFileURL, blnCompression})
        ' The reply is an XmlNode, not a flag, so how success is shown depends on the element the
        ' service returns. Nothing here means no return element came back at all.
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub [UploadFileAsync](ByVal FileData As Byte(), ByVal sListName As String, ByVal xmlPropertyUpdates As System.Xml.XmlNode, ByVal sFolderURL As String, ByVal sFileURL As String, ByVal blnCompression As Boolean)
        ' This forwards with userState Nothing. FileData keeps its first position, and
        ' blnCompression is passed on as a plain Boolean beside the other arguments.
        Me.UploadFileAsync(FileData, sListName, xmlPropertyUpdates, sFolderURL, sFileURL, blnCompression, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub UploadFileAsync(ByVal FileData As Byte(), ByVal sListName As String, ByVal xmlPropertyUpdates As System.Xml.XmlNode, ByVal sFolderURL As String, ByVal sFileURL As String, ByVal blnCompression As Boolean, ByVal userState As Object)
        If (Me.UploadFileOperationCompleted Is Nothing) Then
            Me.UploadFileOperationCompleted = AddressOf Me.OnUploadFileOperationCompleted
        End If
        ' The Object array holds a reference to the caller's FileData array, not a copy. Those
        ' bytes must stay unchanged until UploadFileCompleted fires, since the upload is still
        ' running after this line returns.
        Me.InvokeAsync("UploadFile", New Object() {FileData, sListName, xmlPropertyUpdates, sFolderURL, sFileURL, blnCompression}, Me.UploadFileOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' A failed upload, for example one that ran past the Timeout, reaches handlers through
    ''' invokeArgs.Error instead of being thrown. Nothing stops the program if no handler checks it.
    ''' </summary>
    Private Sub OnUploadFileOperationCompleted(ByVal arg As Object)
        If (Not (Me.UploadFileCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent UploadFileCompleted(Me, New UploadFileCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/UpdateBDCIDProperty", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function UpdateBDCIDProperty(ByVal sSiteURL As String, ByVal sDocumentLibraryName As String, ByVal sItemID As Integer, ByVal sFieldName As String, ByVal sID As String) As String
        ' sItemID is declared Integer, so it is sent as a number, not as text.
        Dim results() As Object = Me.Invoke("UpdateBDCIDProperty", New Object() {sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID})
        ' CType of a Nothing object to String gives Nothing, not an empty string. A missing return
        ' value therefore reaches the caller as Nothing.
        Return CType(results(0), String)
    End Function

    '''<remarks/>
    Public Overloads Sub UpdateBDCIDPropertyAsync(ByVal sSiteURL As String, ByVal sDocumentLibraryName As String, ByVal sItemID As Integer, ByVal sFieldName As String, ByVal sID As String)
        ' sItemID stays an Integer through this forward. It is boxed only when the overload below
        ' builds its Object array, and it keeps its Integer type inside that box.
        Me.UpdateBDCIDPropertyAsync(sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub UpdateBDCIDPropertyAsync(ByVal sSiteURL As String, ByVal sDocumentLibraryName As String, ByVal sItemID As Integer, ByVal sFieldName As String, ByVal sID As String, ByVal userState As Object)
        If (Me.UpdateBDCIDPropertyOperationCompleted Is Nothing) Then
            Me.UpdateBDCIDPropertyOperationCompleted = AddressOf Me.OnUpdateBDCIDPropertyOperationCompleted
        End If
        Me.InvokeAsync("UpdateBDCIDProperty", New Object() {sSiteURL, sDocumentLibraryName, sItemID, sFieldName, sID}, Me.UpdateBDCIDPropertyOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' As with every operation here, a result that arrives while UpdateBDCIDPropertyCompleted has
    ''' no handlers is discarded, including any error it carries.
    ''' </summary>
    Private Sub OnUpdateBDCIDPropertyOperationCompleted(ByVal arg As Object)
        If (Not (Me.UpdateBDCIDPropertyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent UpdateBDCIDPropertyCompleted(Me, New UpdateBDCIDPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetBDCFinders", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [GetBDCFinders](ByVal sLOBInstanceName As String, ByVal sEntity As String) As System.Xml.XmlNode
        ' The two arguments go out in the order sLOBInstanceName, then sEntity, which is the
        ' element order inside the request wrapper.
        Dim results() As Object = Me.Invoke("GetBDCFinders", New Object() {sLOBInstanceName, sEntity})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub [GetBDCFindersAsync](ByVal sLOBInstanceName As String, ByVal sEntity As String)
        ' This passes Nothing as userState, leaving the three-argument overload to create the
        ' completion delegate on the first use.
        Me.GetBDCFindersAsync(sLOBInstanceName, sEntity, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub [GetBDCFindersAsync](ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal userState As Object)
        If (Me.GetBDCFindersOperationCompleted Is Nothing) Then
            ' The brackets around the method name only escape the identifier. AddressOf binds the
            ' same OnGetBDCFindersOperationCompleted that is declared below without brackets.
            Me.GetBDCFindersOperationCompleted = AddressOf Me.[OnGetBDCFindersOperationCompleted]
        End If
        Me.InvokeAsync("GetBDCFinders", New Object() {sLOBInstanceName, sEntity}, Me.GetBDCFindersOperationCompleted, userState)
    End Sub

    Private Sub OnGetBDCFindersOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetBDCFindersCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The reply is handed on exactly as the base class produced it. Any reading of the
            ' XmlNode happens in the handler, not in this method.
            RaiseEvent GetBDCFindersCompleted(Me, New GetBDCFindersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetChildrenOfCurrentWebFromSiteMap", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [GetChildrenOfCurrentWebFromSiteMap](ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String) As System.Xml.XmlNode
        ' sSiteID and sWebID are sent as plain strings. No format check is made on this side, so
        ' any string, including Nothing, goes out as given.
        Dim results() As Object = Me.Invoke("GetChildrenOfCurrentWebFromSiteMap", New Object() {sSiteID, sWebID, sServerURL})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub [GetChildrenOfCurrentWebFromSiteMapAsync](ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String)
        Me.GetChildrenOfCurrentWebFromSiteMapAsync(sSiteID, sWebID, sServerURL, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetChildrenOfCurrentWebFromSiteMapAsync(ByVal sSiteID As String, ByVal sWebID As String, ByVal sServerURL As String, ByVal userState As Object)
        If (Me.GetChildrenOfCurrentWebFromSiteMapOperationCompleted Is Nothing) Then
            ' The delegate points to a private method, so outside code can follow the result only
            ' through the GetChildrenOfCurrentWebFromSiteMapCompleted event.
            Me.GetChildrenOfCurrentWebFromSiteMapOperationCompleted = AddressOf Me.OnGetChildrenOfCurrentWebFromSiteMapOperationCompleted
        End If
        ' The argument order must match the synchronous call above: site, then web, then server
        ' URL.
        Me.InvokeAsync("GetChildrenOfCurrentWebFromSiteMap", New Object() {sSiteID, sWebID, sServerURL}, Me.GetChildrenOfCurrentWebFromSiteMapOperationCompleted, userState)
    End Sub

    Private Sub OnGetChildrenOfCurrentWebFromSiteMapOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetChildrenOfCurrentWebFromSiteMapCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetChildrenOfCurrentWebFromSiteMapCompleted(Me, New GetChildrenOfCurrentWebFromSiteMapCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/QueryBDCMultipleFilters", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [QueryBDCMultipleFilters](ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sFinderFiltersWithValues As String) As System.Data.DataSet
        ' sFinderFiltersWithValues goes out as one String exactly as it was given. This class does
        ' not split or encode the filters, so the caller must build whatever layout the service
        ' expects.
        Dim results() As Object = Me.Invoke("QueryBDCMultipleFilters", New Object() {sLOBInstanceName, sEntity, sFinderFiltersWithValues})
        ' As with QueryBDC, the DataSet is Nothing when the reply holds no value, so test it
        ' before reading Tables.
        Return CType(results(0), System.Data.DataSet)
    End Function

    '''<remarks/>
    Public Overloads Sub [QueryBDCMultipleFiltersAsync](ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sFinderFiltersWithValues As String)
        Me.QueryBDCMultipleFiltersAsync(sLOBInstanceName, sEntity, sFinderFiltersWithValues, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub QueryBDCMultipleFiltersAsync(ByVal sLOBInstanceName As String, ByVal sEntity As String, ByVal sFinderFiltersWithValues As String, ByVal userState As Object)
        If (Me.QueryBDCMultipleFiltersOperationCompleted Is Nothing) Then
            Me.QueryBDCMultipleFiltersOperationCompleted = AddressOf Me.OnQueryBDCMultipleFiltersOperationCompleted
        End If
        ' This operation sends three strings, where QueryBDC sends five. It has no separate
        ' sQueryString, sFieldName or sFinderName argument.
        Me.InvokeAsync("QueryBDCMultipleFilters", New Object() {sLOBInstanceName, sEntity, sFinderFiltersWithValues}, Me.QueryBDCMultipleFiltersOperationCompleted, userState)
    End Sub

    Private Sub OnQueryBDCMultipleFiltersOperationCompleted(ByVal arg As Object)
        If (Not (Me.QueryBDCMultipleFiltersCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Handlers for this operation receive the same shape of args as QueryBDCCompleted.
            ' They must still handle Error themselves, since nothing is thrown on this path.
            RaiseEvent QueryBDCMultipleFiltersCompleted(Me, New QueryBDCMultipleFiltersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSearchMasks", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetSearchMasks() As System.Xml.XmlNode
        ' New Object(-1) {} is an empty array, because -1 is its upper bound. It stands for an
        ' operation that takes no parameters.
        Dim results() As Object = Me.Invoke("GetSearchMasks", New Object(-1) {})
        ' With no arguments, only the first element of results is read. An empty reply yields
        ' Nothing here, not an empty node.
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub GetSearchMasksAsync()
        ' Because there are no arguments and userState is Nothing, every call started this way
        ' looks the same in GetSearchMasksCompleted.
        Me.GetSearchMasksAsync(Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetSearchMasksAsync(ByVal userState As Object)
        If (Me.GetSearchMasksOperationCompleted Is Nothing) Then
            Me.GetSearchMasksOperationCompleted = AddressOf Me.OnGetSearchMasksOperationCompleted
        End If
        ' The empty array is still required. InvokeAsync takes a parameter list whose length must
        ' match the zero parameters of GetSearchMasks.
        Me.InvokeAsync("GetSearchMasks", New Object(-1) {}, Me.GetSearchMasksOperationCompleted, userState)
    End Sub

    Private Sub OnGetSearchMasksOperationCompleted(ByVal arg As Object)
        ' The Nothing test on the event field is the only branch. When nobody subscribes, the
        ' result is not kept anywhere.
        If (Not (Me.GetSearchMasksCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetSearchMasksCompleted(Me, New GetSearchMasksCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSavedSearches", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetSavedSearches() As System.Xml.XmlNode
        ' The call has the same zero-argument shape as GetSearchMasks. The request still carries
        ' the operation's wrapper element, just with nothing inside it.
        Dim results() As Object = Me.Invoke("GetSavedSearches", New Object(-1) {})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub GetSavedSearchesAsync()
        ' This passes Nothing as userState to the one-argument overload, so pending calls of this
        ' form cannot be told apart.
        Me.GetSavedSearchesAsync(Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetSavedSearchesAsync(ByVal userState As Object)
        If (Me.GetSavedSearchesOperationCompleted Is Nothing) Then
            Me.GetSavedSearchesOperationCompleted = AddressOf Me.OnGetSavedSearchesOperationCompleted
        End If
        ' The delegate created on the first call is reused here for every later call of
        ' GetSavedSearchesAsync.
        Me.InvokeAsync("GetSavedSearches", New Object(-1) {}, Me.GetSavedSearchesOperationCompleted, userState)
    End Sub

    Private Sub OnGetSavedSearchesOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetSavedSearchesCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetSavedSearchesCompleted(Me, New GetSavedSearchesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetSiteCollectionsCache", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetSiteCollectionsCache(ByVal sServerURL As String) As System.Xml.XmlNode
        ' Every call goes to the service. This class stores nothing between calls, so two reads
        ' return whatever the service holds at the moment of each one.
        Dim results() As Object = Me.Invoke("GetSiteCollectionsCache", New Object() {sServerURL})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub GetSiteCollectionsCacheAsync(ByVal sServerURL As String)
        ' This forwards with userState Nothing, so results from overlapping cache reads arrive
        ' with no way to match them to their calls.
        Me.GetSiteCollectionsCacheAsync(sServerURL, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetSiteCollectionsCacheAsync(ByVal sServerURL As String, ByVal userState As Object)
        If (Me.GetSiteCollectionsCacheOperationCompleted Is Nothing) Then
            Me.GetSiteCollectionsCacheOperationCompleted = AddressOf Me.OnGetSiteCollectionsCacheOperationCompleted
        End If
        Me.InvokeAsync("GetSiteCollectionsCache", New Object() {sServerURL}, Me.GetSiteCollectionsCacheOperationCompleted, userState)
    End Sub

    Private Sub OnGetSiteCollectionsCacheOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetSiteCollectionsCacheCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The cache reply reaches handlers only through this event. As with the other
            ' operations, it is lost when no handler is attached.
            RaiseEvent GetSiteCollectionsCacheCompleted(Me, New GetSiteCollectionsCacheCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ClearSiteCollectionsCache", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function ClearSiteCollectionsCache(ByVal sServerURL As String) As String
        Dim results() As Object = Me.Invoke("ClearSiteCollectionsCache", New Object() {sServerURL})
        ' The String reply is passed through unchanged. Nothing means the response carried no
        ' value.
        Return CType(results(0), String)
    End Function

    '''<remarks/>
    Public Overloads Sub ClearSiteCollectionsCacheAsync(ByVal sServerURL As String)
        Me.ClearSiteCollectionsCacheAsync(sServerURL, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub ClearSiteCollectionsCacheAsync(ByVal sServerURL As String, ByVal userState As Object)
        If (Me.ClearSiteCollectionsCacheOperationCompleted Is Nothing) Then
            ' This has the same lazy creation as the other operations. The clear and the read of
            ' the cache each use their own delegate and event.
            Me.ClearSiteCollectionsCacheOperationCompleted = AddressOf Me.OnClearSiteCollectionsCacheOperationCompleted
        End If
        ' InvokeAsync returns before the request completes, so a clear followed by an async read
        ' of the cache is not ordered. If the read must see the cleared state, start it from the
        ' completed handler of the clear.
        Me.InvokeAsync("ClearSiteCollectionsCache", New Object() {sServerURL}, Me.ClearSiteCollectionsCacheOperationCompleted, userState)
    End Sub

    Private Sub OnClearSiteCollectionsCacheOperationCompleted(ByVal arg As Object)
        If (Not (Me.ClearSiteCollectionsCacheCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' This event is the point at which the clear is known to be finished. Code that relies
            ' on an emptied cache should start its next work from here.
            RaiseEvent ClearSiteCollectionsCacheCompleted(Me, New ClearSiteCollectionsCacheCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    '''<remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetWebDetailsFromURL", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetWebDetailsFromURL(ByVal sWebUrl As String) As System.Xml.XmlNode
        ' sWebUrl is sent as given, with no check or normalizing here. A trailing slash or a
        ' change of case reaches the service unchanged.
        Dim results() As Object = Me.Invoke("GetWebDetailsFromURL", New Object() {sWebUrl})
        Return CType(results(0), System.Xml.XmlNode)
    End Function

    '''<remarks/>
    Public Overloads Sub GetWebDetailsFromURLAsync(ByVal sWebUrl As String)
        ' This forwards with userState Nothing to the two-argument overload below.
        Me.GetWebDetailsFromURLAsync(sWebUrl, Nothing)
    End Sub

    '''<remarks/>
    Public Overloads Sub GetWebDetailsFromURLAsync(ByVal sWebUrl As String, ByVal userState As Object)
        If (Me.GetWebDetailsFromURLOperationCompleted Is Nothing) Then
            Me.GetWebDetailsFromURLOperationCompleted = AddressOf Me.OnGetWebDetailsFromURLOperationCompleted
        End If
        ' The single URL is copied into the argument array before InvokeAsync returns. Changing
        ' the caller's variable afterwards does not affect the pending request.
        Me.InvokeAsync("GetWebDetailsFromURL", New Object() {sWebUrl}, Me.GetWebDetailsFromURLOperationCompleted, userState)
    End Sub

    Private Sub OnGetWebDetailsFromURLOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetWebDetailsFromURLCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Handlers get the reply for one web URL per call. When several lookups overlap,
            ' UserState is the only field that tells them apart.
            RaiseEvent GetWebDetailsFromURLCompleted(Me, New GetWebDetailsFromURLCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' With literal, wrapped binding, the parameter names become the element names inside the
    ''' request wrapper, so renaming sListName changes what is sent on the wire. The action and both
    ''' namespaces must match the service exactly or the call is rejected.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetListCompressed", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function [GetListCompressed](ByVal sListName As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
        ' sListName is the only argument. The serializer decodes the base64 reply into raw bytes,
        ' so callers receive bytes, not text.
        Dim results() As Object = Me.Invoke("GetListCompressed", New Object() {sListName})
        ' A zero-length array and Nothing are different results here. The first means the service
        ' sent an empty element; the second means it sent none.
        Return CType(results(0), Byte())
    End Function

End Class


End Namespace
