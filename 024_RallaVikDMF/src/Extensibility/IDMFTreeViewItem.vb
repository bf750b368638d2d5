' Declares a COM-imported read-only view of a tree item: its type flags, path, web address and
' owning server.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Extensibility
    <ComImport, Guid("71ACFB98-1DAF-4E46-8F62-90630FE7BBAE")>
    Public Interface IDMFTreeViewItem
        ReadOnly Property BaseItemType As TreeItemTypes
        ReadOnly Property Path As String
        ReadOnly Property WebUrl As String
        ReadOnly Property Server As IServer
    End Interface
End Namespace
