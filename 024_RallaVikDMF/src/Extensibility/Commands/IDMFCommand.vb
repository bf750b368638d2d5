' Declares a COM-imported command contract that extends the WPF ICommand with a read-only name.
Imports System.Runtime.InteropServices
Imports System.Windows.Input

Namespace Extensibility.Commands
    <ComImport, Guid("355866B3-CD72-4CD0-90A0-8EAC73573D22")>
    Public Interface IDMFCommand
        Inherits ICommand

        ReadOnly Property Name As String
    End Interface
End Namespace
