' Declares the COM-imported contract for predictive email filing. Callers hand over email
' properties with SetEmailProperties and start processing with ProcessEmailsAsync. Completion is
' reported through an optional IRemoteTaskCompletionSource.
Imports System.Runtime.InteropServices


Namespace Extensibility.PEF

    <ComImport, Guid("2BCCA72F-909A-4379-B693-5889F559ED91")>
    Public Interface IOutlookItems

        Property IncomingFieldCondition As String

        ''' <param name="predictiveFilingType">DEPRECATED. Use PredictiveEmailFilingCondition instead.</param>
        Sub SetEmailProperties(emailProps As IList(Of IEmailProperties), folderId As String, olNamespace As Object, storeId As String, trackingServer As String, predictiveFilingType As String)

        Sub ProcessEmailsAsync(fieldCondition As String, trackingServer As String, retainExistingPEFLocation As String, isAutomaticFiling As Boolean, Optional tcs As IRemoteTaskCompletionSource = Nothing)

    End Interface


    ''' <summary>
    ''' The enum is marked Flags, but To is zero, so To cannot be tested as its own bit. A value of
    ''' 3 reads as From Or ConversationId, and To is indistinguishable from no flags.
    ''' </summary>
    <System.Flags()> <Guid("D09D9770-CCCF-40A2-9671-86BA1B826022")> Public Enum PredictiveEmailFilingCondition
        [To] = 0
        From = 1
        ConversationId = 2
    End Enum

End Namespace
