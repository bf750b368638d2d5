' Declares the result returned by PrepareItemForSave, exposing its file paths as an untyped
' dictionary.
Imports System.Runtime.InteropServices
Imports System.Collections
Imports System.ComponentModel.Composition
Namespace Extensibility.Email
    <ComImport, Guid("4D4ED1F5-DC51-4367-921C-AA26BA2F3CA2")>
    Public Interface IOutlookItemSaveInfo
        ReadOnly Property FilePaths As IDictionary
    End Interface
End Namespace
