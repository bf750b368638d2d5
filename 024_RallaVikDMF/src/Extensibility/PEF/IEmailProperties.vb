' Declares a COM-imported bag of email properties held as settable string key-value pairs.
Imports System.Runtime.InteropServices

Namespace Extensibility.PEF
    <ComImport, Guid("8C007C01-A18F-46F8-8875-CEE8890D02D5")>
    Public Interface IEmailProperties
        Property Values As Generic.IDictionary(Of String, String)
    End Interface

End Namespace
