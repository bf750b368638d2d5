' Declares a COM-imported server contract that exposes its address as a Uri and raises
' property-change notifications.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Namespace Extensibility
    <ComImport, Guid("1D65C72D-5950-4971-BCC5-7EEE76E0B62A")>
    Public Interface IServer
        Inherits INotifyPropertyChanged

        ReadOnly Property Path() As Uri
    End Interface
End Namespace
