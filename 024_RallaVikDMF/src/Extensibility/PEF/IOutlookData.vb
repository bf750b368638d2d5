' Declares COM-imported filing data for an Outlook item: its display name, saved location and
' keyed suggested locations.
Imports System.Runtime.InteropServices

Namespace Extensibility.PEF
    <ComImport, Guid("9636C4F3-CB9E-49CF-83F0-A0B67D2F479A")>
    Public Interface IOutlookData
        Property UrlDisplayName As String
        Property SavedLocation As String
        Property SuggestedLocations As IDictionary(Of String, String)
    End Interface
End Namespace
