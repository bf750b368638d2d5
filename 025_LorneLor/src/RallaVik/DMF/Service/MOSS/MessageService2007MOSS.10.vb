' Exposes the message server's document-library operations as a SOAP client. Each remote operation
' appears as a blocking function, two Async overloads and, for most operations, a private
' completion handler. The blocking form passes its arguments in declared order to the inherited
' Invoke, which serializes them into a wrapped, literal SOAP request and returns the reply parts
' as an object array whose first element is the return value. The Async forms call InvokeAsync
' with a completion callback that is created once per operation and then reused. When the reply
' arrives, the handler packs results, error, cancellation flag and user state into an event-args
' object and raises that operation's Completed event, but only if a handler is attached.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace RallaVik.DMF.Service.MOSS

    Partial Public Class MessageService2007MOSS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The SOAPAction string and the request and response namespaces must match what the server
        ''' expects. Wrapped means the four parameters travel as child elements of one element named
        ''' after the operation. Literal means they are written as plain XML, without SOAP-encoding
        ''' type annotations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/DMFCustomAddDocLib", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function DMFCustomAddDocLib(ByVal sSite As String, ByVal sDocLibName As String, ByVal sDocLibDescr As String, ByVal sCustomTemplateTemplate As String) As String
            ' The operation name string must equal this method's own name, because Invoke finds
            ' the method's SOAP metadata by that name. The array order must follow the parameter
            ' list, because position decides which element name each value is written under. A
            ' SOAP fault from the server surfaces here as a thrown exception, not as a return
            ' value.
            Dim results() As Object = Me.Invoke("DMFCustomAddDocLib", New Object() {sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate})
            ' Element 0 is the return value; further elements would hold out parameters, and this
            ' operation has none. A Nothing result passes through the String cast as Nothing.
            Return CType(results(0), String)
        End Function

        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state, so the completion event
        ''' carries no caller token to match it back to this request.
        ''' </summary>
        Public Overloads Sub DMFCustomAddDocLibAsync(ByVal sSite As String, ByVal sDocLibName As String, ByVal sDocLibDescr As String, ByVal sCustomTemplateTemplate As String)
            Me.DMFCustomAddDocLibAsync(sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate, Nothing)
        End Sub

        ''' <summary>
        ''' userState comes back unchanged in the completion event and identifies the pending call.
        ''' InvokeAsync rejects a non-null value that another call still pending on this proxy is
        ''' already using.
        ''' </summary>
        Public Overloads Sub DMFCustomAddDocLibAsync(ByVal sSite As String, ByVal sDocLibName As String, ByVal sDocLibDescr As String, ByVal sCustomTemplateTemplate As String, ByVal userState As Object)
            ' The callback delegate is built on the first async call and reused afterwards, so
            ' repeated calls share one delegate instance.
            If (Me.DMFCustomAddDocLibOperationCompleted Is Nothing) Then
                Me.DMFCustomAddDocLibOperationCompleted = AddressOf Me.OnDMFCustomAddDocLibOperationCompleted
            End If
            ' Returns at once, and the request runs in the background. The inherited InvokeAsync
            ' later posts the cached callback through the synchronization context captured at this
            ' call, so in a UI application the Completed event runs on the calling thread.
            Me.InvokeAsync("DMFCustomAddDocLib", New Object() {sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate}, Me.DMFCustomAddDocLibOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Runs once for each asynchronous request, whether it ended in success, failure or
        ''' cancellation.
        ''' </summary>
        Private Sub OnDMFCustomAddDocLibOperationCompleted(ByVal arg As Object)
            ' VB keeps an event's handlers in a hidden field named after the event plus Event.
            ' Checking it skips building the event args when nobody listens, and in that case the
            ' result is simply dropped.
            If (Not (Me.DMFCustomAddDocLibCompletedEvent) Is Nothing) Then
                ' The parameter is typed Object to fit the SendOrPostCallback signature, but
                ' InvokeAsync passes InvokeCompletedEventArgs, so this cast holds.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are forwarded unchanged. After a failure
                ' Error is set, and Results should not be relied on.
                RaiseEvent DMFCustomAddDocLibCompleted(Me, New DMFCustomAddDocLibCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same wire format as the plain variant, except that the wrapped request carries a fifth
        ''' element holding the Boolean as xsd:boolean text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/DMFCustomAddDocLibWithQuickLaunch", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function DMFCustomAddDocLibWithQuickLaunch(ByVal sSite As String, ByVal sDocLibName As String, ByVal sDocLibDescr As String, ByVal sCustomTemplateTemplate As String, ByVal blnAddToQuickLaunch As Boolean) As String
            ' The flag goes last in the argument array. Moving it would send the values under the
            ' wrong element names.
            Dim results() As Object = Me.Invoke("DMFCustomAddDocLibWithQuickLaunch", New Object() {sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate, blnAddToQuickLaunch})
            Return CType(results(0), String)
        End Function

        ''' <summary>
        ''' Passes Nothing as the user state, exactly as the plain variant's short overload does.
        ''' </summary>
        Public Overloads Sub DMFCustomAddDocLibWithQuickLaunchAsync(ByVal sSite As String, ByVal sDocLibName As String, ByVal sDocLibDescr As String, ByVal sCustomTemplateTemplate As String, ByVal blnAddToQuickLaunch As Boolean)
            Me.DMFCustomAddDocLibWithQuickLaunchAsync(sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate, blnAddToQuickLaunch, Nothing)
        End Sub

        Public Overloads Sub DMFCustomAddDocLibWithQuickLaunchAsync(ByVal sSite As String, ByVal sDocLibName As String, ByVal sDocLibDescr As String, ByVal sCustomTemplateTemplate As String, ByVal blnAddToQuickLaunch As Boolean, ByVal userState As Object)
            ' Each operation has its own cached callback, so completing one operation never raises
            ' another operation's event.
            If (Me.DMFCustomAddDocLibWithQuickLaunchOperationCompleted Is Nothing) Then
                Me.DMFCustomAddDocLibWithQuickLaunchOperationCompleted = AddressOf Me.OnDMFCustomAddDocLibWithQuickLaunchOperationCompleted
            End If
            ' The five values are boxed into the array in the same order as the blocking form; the
            ' Boolean travels as a boxed value.
            Me.InvokeAsync("DMFCustomAddDocLibWithQuickLaunch", New Object() {sSite, sDocLibName, sDocLibDescr, sCustomTemplateTemplate, blnAddToQuickLaunch}, Me.DMFCustomAddDocLibWithQuickLaunchOperationCompleted, userState)
        End Sub

        Private Sub OnDMFCustomAddDocLibWithQuickLaunchOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the outcome of this call is silently discarded, including
            ' any error.
            If (Not (Me.DMFCustomAddDocLibWithQuickLaunchCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event args receive the raw Results array; a failed call delivers its
                ' exception through Error instead.
                RaiseEvent DMFCustomAddDocLibWithQuickLaunchCompleted(Me, New DMFCustomAddDocLibWithQuickLaunchCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Seven parameters name a source and a destination (web, library, file) plus an overwrite
        ''' flag. All are sent as separate elements in this order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/Copy", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Copy(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFile As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean) As String
            ' For example, copying a file between two webs fills positions 0 to 2 with the source
            ' parts, 3 to 5 with the destination parts and 6 with the overwrite flag.
            Dim results() As Object = Me.Invoke("Copy", New Object() {sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite})
            ' The string reply is handed back without interpretation; this proxy does not check it
            ' for success or failure text.
            Return CType(results(0), String)
        End Function

        Public Overloads Sub CopyAsync(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFile As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean)
            ' Delegates to the full overload with Nothing as the user state.
            Me.CopyAsync(sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite, Nothing)
        End Sub

        Public Overloads Sub CopyAsync(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFile As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean, ByVal userState As Object)
            ' First-use initialization of the shared completion callback for Copy.
            If (Me.CopyOperationCompleted Is Nothing) Then
                Me.CopyOperationCompleted = AddressOf Me.OnCopyOperationCompleted
            End If
            ' The argument array mirrors the blocking call exactly, so both paths produce the same
            ' request body.
            Me.InvokeAsync("Copy", New Object() {sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite}, Me.CopyOperationCompleted, userState)
        End Sub

        Private Sub OnCopyOperationCompleted(ByVal arg As Object)
            ' Checks the hidden handler field before doing any work for the completion.
            If (Not (Me.CopyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CopyCompleted(Me, New CopyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' importFile is marked base64Binary, so the whole byte array is written as base64 text
        ''' inside one element. Base64 turns every 3 bytes into 4 characters: a 3,000,000-byte file
        ''' becomes 4,000,000 characters in the request. The entire file is held in memory on this
        ''' side while the request is built.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ImportWithVersions", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ImportWithVersions(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal importFile() As Byte, ByVal sDestinationWeb As String, ByVal sDestinationFolderURL As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean) As String
            ' The byte array goes first in the argument array, matching the first declared
            ' parameter.
            Dim results() As Object = Me.Invoke("ImportWithVersions", New Object() {importFile, sDestinationWeb, sDestinationFolderURL, sDestinationFile, blnOverWrite})
            ' The reply is read as a single string and returned unchanged.
            Return CType(results(0), String)
        End Function

        Public Overloads Sub ImportWithVersionsAsync(ByVal importFile() As Byte, ByVal sDestinationWeb As String, ByVal sDestinationFolderURL As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean)
            ' Short form with Nothing as the user state.
            Me.ImportWithVersionsAsync(importFile, sDestinationWeb, sDestinationFolderURL, sDestinationFile, blnOverWrite, Nothing)
        End Sub

        Public Overloads Sub ImportWithVersionsAsync(ByVal importFile() As Byte, ByVal sDestinationWeb As String, ByVal sDestinationFolderURL As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean, ByVal userState As Object)
            If (Me.ImportWithVersionsOperationCompleted Is Nothing) Then
                Me.ImportWithVersionsOperationCompleted = AddressOf Me.OnImportWithVersionsOperationCompleted
            End If
            ' The request body can be large here, yet InvokeAsync still returns immediately while
            ' the upload proceeds in the background.
            Me.InvokeAsync("ImportWithVersions", New Object() {importFile, sDestinationWeb, sDestinationFolderURL, sDestinationFile, blnOverWrite}, Me.ImportWithVersionsOperationCompleted, userState)
        End Sub

        Private Sub OnImportWithVersionsOperationCompleted(ByVal arg As Object)
            ' Skips the event when no handler is attached, so a failed upload goes unnoticed in
            ' that case.
            If (Not (Me.ImportWithVersionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ImportWithVersionsCompleted(Me, New ImportWithVersionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The XmlElement attribute on the return type tells the serializer that the reply element
        ''' holds base64 text, which it decodes back into bytes.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ExportWithVersions", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ExportWithVersions(ByVal sSourceWeb As String, ByVal sSourceFile As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' Only two string elements are sent; all of the bulk travels in the reply.
            Dim results() As Object = Me.Invoke("ExportWithVersions", New Object() {sSourceWeb, sSourceFile})
            ' The cast is to Byte() because the serializer has already decoded the base64 element
            ' into a byte array.
            Return CType(results(0), Byte())
        End Function

        Public Overloads Sub ExportWithVersionsAsync(ByVal sSourceWeb As String, ByVal sSourceFile As String)
            Me.ExportWithVersionsAsync(sSourceWeb, sSourceFile, Nothing)
        End Sub

        ''' <summary>
        ''' userState works as in the other operations and must not repeat among calls still
        ''' pending.
        ''' </summary>
        Public Overloads Sub ExportWithVersionsAsync(ByVal sSourceWeb As String, ByVal sSourceFile As String, ByVal userState As Object)
            If (Me.ExportWithVersionsOperationCompleted Is Nothing) Then
                Me.ExportWithVersionsOperationCompleted = AddressOf Me.OnExportWithVersionsOperationCompleted
            End If
            Me.InvokeAsync("ExportWithVersions", New Object() {sSourceWeb, sSourceFile}, Me.ExportWithVersionsOperationCompleted, userState)
        End Sub

        Private Sub OnExportWithVersionsOperationCompleted(ByVal arg As Object)
            ' The event args built below carry the decoded byte array inside Results.
            If (Not (Me.ExportWithVersionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExportWithVersionsCompleted(Me, New ExportWithVersionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' sSourceFileURLs is serialized as a sequence of string elements under one parameter
        ''' element. The reply is again a single base64-decoded byte array, not one array per file.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ExportMultipleWithVersions", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ExportMultipleWithVersions(ByVal sSourceWeb As String, ByVal sSourceFileURLs() As String) As <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> Byte()
            ' The string array is placed in the argument array as one object, so the serializer
            ' sees it as a single array-valued parameter.
            Dim results() As Object = Me.Invoke("ExportMultipleWithVersions", New Object() {sSourceWeb, sSourceFileURLs})
            ' However many URLs were sent, the reply is one byte array.
            Return CType(results(0), Byte())
        End Function

        Public Overloads Sub ExportMultipleWithVersionsAsync(ByVal sSourceWeb As String, ByVal sSourceFileURLs() As String)
            Me.ExportMultipleWithVersionsAsync(sSourceWeb, sSourceFileURLs, Nothing)
        End Sub

        ''' <summary>
        ''' Same pattern as the single-file export, differing only in the array parameter.
        ''' </summary>
        Public Overloads Sub ExportMultipleWithVersionsAsync(ByVal sSourceWeb As String, ByVal sSourceFileURLs() As String, ByVal userState As Object)
            If (Me.ExportMultipleWithVersionsOperationCompleted Is Nothing) Then
                Me.ExportMultipleWithVersionsOperationCompleted = AddressOf Me.OnExportMultipleWithVersionsOperationCompleted
            End If
            Me.InvokeAsync("ExportMultipleWithVersions", New Object() {sSourceWeb, sSourceFileURLs}, Me.ExportMultipleWithVersionsOperationCompleted, userState)
        End Sub

        Private Sub OnExportMultipleWithVersionsOperationCompleted(ByVal arg As Object)
            ' No handler means the exported bytes are dropped.
            If (Not (Me.ExportMultipleWithVersionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExportMultipleWithVersionsCompleted(Me, New ExportMultipleWithVersionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Declared as a Sub, so the response carries no return element. sLocalPath, sLocalFileName
        ''' and sCompress are sent as plain strings; nothing in this process touches a local path.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ExportLocalWithVersions", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Sub ExportLocalWithVersions(ByVal sSourceWeb As String, ByVal sSourceFile As String, ByVal sLocalPath As String, ByVal sLocalFileName As String, ByVal sCompress As String)
            ' The result of Invoke is discarded, because there is no return value to read. The
            ' call still blocks until the reply arrives, and a failure shows up only as a thrown
            ' exception.
            Me.Invoke("ExportLocalWithVersions", New Object() {sSourceWeb, sSourceFile, sLocalPath, sLocalFileName, sCompress})
        End Sub

        Public Overloads Sub ExportLocalWithVersionsAsync(ByVal sSourceWeb As String, ByVal sSourceFile As String, ByVal sLocalPath As String, ByVal sLocalFileName As String, ByVal sCompress As String)
            Me.ExportLocalWithVersionsAsync(sSourceWeb, sSourceFile, sLocalPath, sLocalFileName, sCompress, Nothing)
        End Sub

        Public Overloads Sub ExportLocalWithVersionsAsync(ByVal sSourceWeb As String, ByVal sSourceFile As String, ByVal sLocalPath As String, ByVal sLocalFileName As String, ByVal sCompress As String, ByVal userState As Object)
            ' Cached callback for the only operation here whose completion carries no result.
            If (Me.ExportLocalWithVersionsOperationCompleted Is Nothing) Then
                Me.ExportLocalWithVersionsOperationCompleted = AddressOf Me.OnExportLocalWithVersionsOperationCompleted
            End If
            ' The five strings are sent in declared order, just as in the blocking call.
            Me.InvokeAsync("ExportLocalWithVersions", New Object() {sSourceWeb, sSourceFile, sLocalPath, sLocalFileName, sCompress}, Me.ExportLocalWithVersionsOperationCompleted, userState)
        End Sub

        Private Sub OnExportLocalWithVersionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExportLocalWithVersionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' With no return value there is nothing to take from Results, so the plain
                ' AsyncCompletedEventArgs is used. It carries only the error, the cancellation
                ' flag and the user state.
                RaiseEvent ExportLocalWithVersionsCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Unlike Move, the file parameters here are still single strings, not arrays, so a list of
        ''' files must be packed into one string per side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/MoveMultipleFiles", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function MoveMultipleFiles(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFiles As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFiles As String, ByVal blnOverWrite As Boolean) As String
            ' Same seven-slot layout as Copy and Move, with the packed file strings in positions 2
            ' and 5.
            Dim results() As Object = Me.Invoke("MoveMultipleFiles", New Object() {sSourceWeb, sSourceDocLib, sSourceFiles, sDestinationWeb, sDestinationDocLib, sDestinationFiles, blnOverWrite})
            ' The single string reply covers the whole batch; this proxy does not split it per
            ' file.
            Return CType(results(0), String)
        End Function

        Public Overloads Sub MoveMultipleFilesAsync(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFiles As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFiles As String, ByVal blnOverWrite As Boolean)
            Me.MoveMultipleFilesAsync(sSourceWeb, sSourceDocLib, sSourceFiles, sDestinationWeb, sDestinationDocLib, sDestinationFiles, blnOverWrite, Nothing)
        End Sub

        Public Overloads Sub MoveMultipleFilesAsync(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFiles As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFiles As String, ByVal blnOverWrite As Boolean, ByVal userState As Object)
            ' Lazily creates the callback on the first MoveMultipleFilesAsync call.
            If (Me.MoveMultipleFilesOperationCompleted Is Nothing) Then
                Me.MoveMultipleFilesOperationCompleted = AddressOf Me.OnMoveMultipleFilesOperationCompleted
            End If
            Me.InvokeAsync("MoveMultipleFiles", New Object() {sSourceWeb, sSourceDocLib, sSourceFiles, sDestinationWeb, sDestinationDocLib, sDestinationFiles, blnOverWrite}, Me.MoveMultipleFilesOperationCompleted, userState)
        End Sub

        Private Sub OnMoveMultipleFilesOperationCompleted(ByVal arg As Object)
            ' The event is raised only when at least one handler is attached.
            If (Not (Me.MoveMultipleFilesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MoveMultipleFilesCompleted(Me, New MoveMultipleFilesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Shares its parameter list and wire layout with Copy; only the operation name and
        ''' SOAPAction differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/Move", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Move(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFile As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean) As String
            ' The operation name selects Move on the server; swapping in Copy's name would send a
            ' copy request with identical arguments.
            Dim results() As Object = Me.Invoke("Move", New Object() {sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite})
            Return CType(results(0), String)
        End Function

        Public Overloads Sub MoveAsync(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFile As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean)
            Me.MoveAsync(sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite, Nothing)
        End Sub

        Public Overloads Sub MoveAsync(ByVal sSourceWeb As String, ByVal sSourceDocLib As String, ByVal sSourceFile As String, ByVal sDestinationWeb As String, ByVal sDestinationDocLib As String, ByVal sDestinationFile As String, ByVal blnOverWrite As Boolean, ByVal userState As Object)
            ' Move keeps its own callback, distinct from Copy's, so each operation raises its own
            ' event.
            If (Me.MoveOperationCompleted Is Nothing) Then
                Me.MoveOperationCompleted = AddressOf Me.OnMoveOperationCompleted
            End If
            Me.InvokeAsync("Move", New Object() {sSourceWeb, sSourceDocLib, sSourceFile, sDestinationWeb, sDestinationDocLib, sDestinationFile, blnOverWrite}, Me.MoveOperationCompleted, userState)
        End Sub

        Private Sub OnMoveOperationCompleted(ByVal arg As Object)
            ' No listener means the move's result string is dropped.
            If (Not (Me.MoveCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MoveCompleted(Me, New MoveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends a site ID, a server URL and the last change token, all as plain strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetValidSitesGUIDFromChangeLog", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetValidSitesGUIDFromChangeLog(ByVal sSiteID As String, ByVal sServerURL As String, ByVal sLastChangeToken As String) As System.Xml.XmlNode
            ' The change token is passed through as an opaque string; this proxy never parses or
            ' updates it.
            Dim results() As Object = Me.Invoke("GetValidSitesGUIDFromChangeLog", New Object() {sSiteID, sServerURL, sLastChangeToken})
            ' Returning XmlNode makes the serializer hand back the raw XML of the result element
            ' instead of mapping it to a typed object, so callers must walk the node themselves.
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        Public Overloads Sub GetValidSitesGUIDFromChangeLogAsync(ByVal sSiteID As String, ByVal sServerURL As String, ByVal sLastChangeToken As String)
            Me.GetValidSitesGUIDFromChangeLogAsync(sSiteID, sServerURL, sLastChangeToken, Nothing)
        End Sub

        Public Overloads Sub GetValidSitesGUIDFromChangeLogAsync(ByVal sSiteID As String, ByVal sServerURL As String, ByVal sLastChangeToken As String, ByVal userState As Object)
            ' Cached callback for the change-log query.
            If (Me.GetValidSitesGUIDFromChangeLogOperationCompleted Is Nothing) Then
                Me.GetValidSitesGUIDFromChangeLogOperationCompleted = AddressOf Me.OnGetValidSitesGUIDFromChangeLogOperationCompleted
            End If
            Me.InvokeAsync("GetValidSitesGUIDFromChangeLog", New Object() {sSiteID, sServerURL, sLastChangeToken}, Me.GetValidSitesGUIDFromChangeLogOperationCompleted, userState)
        End Sub

        Private Sub OnGetValidSitesGUIDFromChangeLogOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetValidSitesGUIDFromChangeLogCompletedEvent) Is Nothing) Then
                ' On success the XmlNode sits in Results element 0 for the event args to expose.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetValidSitesGUIDFromChangeLogCompleted(Me, New GetValidSitesGUIDFromChangeLogCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes no parameters, so the wrapped request element is sent empty.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/Version", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function Version() As String
            ' In VB an array bound gives the highest index, so Object(-1) is a zero-length array:
            ' no values are serialized.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            Return CType(results(0), String)
        End Function

        Public Overloads Sub VersionAsync()
            ' Passes Nothing as the user state.
            Me.VersionAsync(Nothing)
        End Sub

        Public Overloads Sub VersionAsync(ByVal userState As Object)
            If (Me.VersionOperationCompleted Is Nothing) Then
                Me.VersionOperationCompleted = AddressOf Me.OnVersionOperationCompleted
            End If
            ' The same zero-length array is used here, matching the blocking call.
            Me.InvokeAsync("Version", New Object(-1) {}, Me.VersionOperationCompleted, userState)
        End Sub

        Private Sub OnVersionOperationCompleted(ByVal arg As Object)
            ' Builds the event args only when someone listens.
            If (Not (Me.VersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VersionCompleted(Me, New VersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Both the site URL and the property key go as strings. The key is passed through as-is,
        ''' with no checking or encoding beyond normal XML escaping.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/GetWebAppProperty", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetWebAppProperty(ByVal siteUrl As String, ByVal propertykey As String) As String
            ' Two-element argument array, in the order siteUrl then propertykey.
            Dim results() As Object = Me.Invoke("GetWebAppProperty", New Object() {siteUrl, propertykey})
            ' The property value comes back as a string and may be Nothing if the reply element is
            ' nil or absent.
            Return CType(results(0), String)
        End Function

        Public Overloads Sub GetWebAppPropertyAsync(ByVal siteUrl As String, ByVal propertykey As String)
            Me.GetWebAppPropertyAsync(siteUrl, propertykey, Nothing)
        End Sub

        Public Overloads Sub GetWebAppPropertyAsync(ByVal siteUrl As String, ByVal propertykey As String, ByVal userState As Object)
            ' First-use creation of this operation's callback.
            If (Me.GetWebAppPropertyOperationCompleted Is Nothing) Then
                Me.GetWebAppPropertyOperationCompleted = AddressOf Me.OnGetWebAppPropertyOperationCompleted
            End If
            Me.InvokeAsync("GetWebAppProperty", New Object() {siteUrl, propertykey}, Me.GetWebAppPropertyOperationCompleted, userState)
        End Sub

        Private Sub OnGetWebAppPropertyOperationCompleted(ByVal arg As Object)
            ' Skips the event when nothing is attached.
            If (Not (Me.GetWebAppPropertyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetWebAppPropertyCompleted(Me, New GetWebAppPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' No parameters; the call exists only for its effect on the server and its string reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/ClearTreeCache", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function ClearTreeCache() As String
            ' Uses a zero-length argument array, as Version does.
            Dim results() As Object = Me.Invoke("ClearTreeCache", New Object(-1) {})
            Return CType(results(0), String)
        End Function

        Public Overloads Sub ClearTreeCacheAsync()
            Me.ClearTreeCacheAsync(Nothing)
        End Sub

        Public Overloads Sub ClearTreeCacheAsync(ByVal userState As Object)
            ' Callback cached on the first ClearTreeCacheAsync call.
            If (Me.ClearTreeCacheOperationCompleted Is Nothing) Then
                Me.ClearTreeCacheOperationCompleted = AddressOf Me.OnClearTreeCacheOperationCompleted
            End If
            ' Returns immediately, and the reply string later arrives through the Completed event.
            Me.InvokeAsync("ClearTreeCache", New Object(-1) {}, Me.ClearTreeCacheOperationCompleted, userState)
        End Sub

        Private Sub OnClearTreeCacheOperationCompleted(ByVal arg As Object)
            ' Without a handler the reply string is dropped.
            If (Not (Me.ClearTreeCacheCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ClearTreeCacheCompleted(Me, New ClearTreeCacheCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends a web URL and a user name; the reply element is read as an integer.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.rallavik.com.au/DMF/MessageServer/EnsureUser", RequestNamespace:="http://www.rallavik.com.au/DMF/MessageServer", ResponseNamespace:="http://www.rallavik.com.au/DMF/MessageServer", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function EnsureUser(ByVal sWebURL As String, ByVal sUserName As String) As Integer
            ' The user name is sent exactly as given; no trimming or case change happens here.
            Dim results() As Object = Me.Invoke("EnsureUser", New Object() {sWebURL, sUserName})
            ' The boxed reply is unboxed by CType. If element 0 were Nothing, VB would convert it
            ' to 0 rather than throw.
            Return CType(results(0), Integer)
        End Function

        Public Overloads Sub EnsureUserAsync(ByVal sWebURL As String, ByVal sUserName As String)
            ' Delegates with Nothing as the user state.
            Me.EnsureUserAsync(sWebURL, sUserName, Nothing)
        End Sub

        Public Overloads Sub EnsureUserAsync(ByVal sWebURL As String, ByVal sUserName As String, ByVal userState As Object)
            ' The callback is cached on the first call, as for every other operation.
            If (Me.EnsureUserOperationCompleted Is Nothing) Then
                Me.EnsureUserOperationCompleted = AddressOf Me.OnEnsureUserOperationCompleted
            End If
            ' Sends the same two-element argument array as the blocking EnsureUser, so both paths
            ' produce an identical request.
            Me.InvokeAsync("EnsureUser", New Object() {sWebURL, sUserName}, Me.EnsureUserOperationCompleted, userState)
        End Sub

    End Class

End Namespace
