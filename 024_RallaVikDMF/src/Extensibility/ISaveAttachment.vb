' Declares the COM-imported result of GetFileLocationsToSave, carrying the chosen save locations
' as a string-to-string dictionary.
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports System

Namespace Extensibility

    <ComImport, Guid("2BB8D869-DB67-4D95-B3B2-855A744E19DF")> Public Interface ISaveAttachment
        Property FileLocationsToSave As Generic.Dictionary(Of String, String)
    End Interface

End Namespace
