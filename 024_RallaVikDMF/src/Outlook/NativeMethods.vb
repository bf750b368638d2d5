' Declares the delegate signatures used to hand dropped data to listeners, whether storage,
' stream, byte arrays, data objects or file names. It also declares an internal contract for
' controls that react to drag enter, leave and drop.
Imports System.ComponentModel.Composition
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows.Interop

Namespace Outlook
    Friend Delegate Sub StorageDroppedHandler(sender As Object, filename As String, storage As NativeMethods.IStorage)
    Friend Delegate Sub StreamDroppedHandler(sender As Object, filename As String, stream As NativeMethods.IStream)
    Friend Delegate Sub StreamListDroppedHandler(sender As Object, filename As List(Of String), filecontentList As List(Of Byte()))
    Friend Delegate Sub DataDroppedHandler(sender As Object, data As System.Windows.DataObject, keystate As Integer)
    Friend Delegate Sub FilenameDroppedHandler(sender As Object, filename As String)
    Public Delegate Sub DroppedFormDataHandler(sender As Object, data As System.Windows.DataObject, KeyState As Integer)

    Public Delegate Sub DroppedByteArrayListAvailableHandler(sender As Object, filename As List(Of String), filecontentList As List(Of Byte()))
    Public Delegate Sub DroppedByteArrayAvailableHandler(sender As Object, filename As String, bytes As Byte())
    Public Delegate Sub DraggedOverHandler(sender As Object)

    ''' <summary>
    ''' DragEnter receives a file name, while DragLeave and DragDrop take none, so any state needed
    ''' at drop time has to be kept from DragEnter.
    ''' </summary>
    Friend Interface IDropTargetControl
        Sub Activate()
        Sub DragEnter(filename As String)
        Sub DragLeave()
        Sub DragDrop()
    End Interface

End Namespace
