Imports System.Runtime.InteropServices

Namespace Extensibility
    ''' <summary>
    ''' The DMF product's TaskCompletionSource class is NOT available in the Outlook Add-In's AppDomain. For this reason,
    ''' the DMF product has its own class which dispatches a .NET interface, so the Outlook Add-In can call SetResult or
    ''' SetException.
    ''' 
    ''' I considered proxying/marshalling the TaskCompletionSource class via MarshalByRefObject or another technique instead.
    ''' However, that would have introduced a lot of layers of complexity - I would have to move the TaskCompletionSource
    ''' into our Utilities assembly to make it marshaled by value. Furthermore, when dep-injecting via MEF the Application
    ''' domain needs the type anyway, so I would then be forced to deploy both copies for it to work.
    ''' </summary>
    <ComImport>
    <Guid("31277842-9851-4255-8B1B-CC8FAC057B5D")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface IRemoteTaskCompletionSource

        ''' <summary>
        ''' Takes an array, so several failures can be reported in one call; wrap a single exception
        ''' in a one-element array.
        ''' </summary>
        Sub SetException(exception() As Exception)
        ''' <summary>
        ''' The result is typed Object, so the receiving side must cast it to whatever type it
        ''' expects.
        ''' </summary>
        Sub SetResult(result As [Object])

    End Interface

End Namespace
