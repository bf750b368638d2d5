Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Namespace Extensibility
    ''' <summary>
    ''' olNamespace is typed Object, so a wrong argument type is not caught at compile time.
    ''' </summary>
    <ComImport, Guid("6D7792F1-24D1-4555-949E-15E932E6B6B0")>
    Public Interface IOutlookExplorer

        ''' <summary>
        ''' Prompts the user. Returns the location(s) to save attachments.
        ''' </summary>
        Function GetFileLocationsToSave(paramsXml As String, olNamespace As Object) As ISaveAttachment

    End Interface

End Namespace
