' Declares a COM-imported handler that receives each drop event together with the Outlook add-in
' contract.
Imports System.Runtime.InteropServices
Imports System.Windows

Namespace Extensibility.Email

    <ComImport, Guid("23CF8D8E-AF64-439A-A0B9-221C31ED297D")>
    Public Interface IDropZoneHandler
        Sub OnDrop(dmfAddin As IDmfOutlookAddIn, e As DragEventArgs)
    End Interface
End Namespace
