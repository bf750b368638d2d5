Namespace Outlook
''' <summary>
''' Marshal for this namespace's calls (as in 017): ReleaseComObject releases a COM object as the framework does;
''' objects that are not COM objects (Outlook's stand-in items under Mono) hold no COM reference and the framework's
''' call would throw for them, so they are left to the garbage collector. The other members are the framework's.
''' </summary>
Friend NotInheritable Class Marshal

    Private Sub New()
    End Sub

    Public Shared Function ReleaseComObject(o As Object) As Integer
        If Runtime.InteropServices.Marshal.IsComObject(o) Then Return Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Return 0
    End Function

    Public Shared Function AllocHGlobal(cb As Integer) As IntPtr
        Return Runtime.InteropServices.Marshal.AllocHGlobal(cb)
    End Function

    Public Shared Sub Copy(source As IntPtr, destination As Byte(), startIndex As Integer, length As Integer)
        Runtime.InteropServices.Marshal.Copy(source, destination, startIndex, length)
    End Sub

    Public Shared Sub FreeHGlobal(hglobal As IntPtr)
        Runtime.InteropServices.Marshal.FreeHGlobal(hglobal)
    End Sub

End Class
End Namespace
