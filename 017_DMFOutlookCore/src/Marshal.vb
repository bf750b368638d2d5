''' <summary>
''' Marshal.ReleaseComObject for this project's calls: releases a COM object as the framework does. Objects that are
''' not COM objects (Outlook's stand-in items under Mono) hold no COM reference, and the framework's call would throw
''' for them, so they are left to the garbage collector.
''' </summary>
Friend NotInheritable Class Marshal

    Private Sub New()
    End Sub

    Public Shared Function ReleaseComObject(o As Object) As Integer
        If System.Runtime.InteropServices.Marshal.IsComObject(o) Then Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
        Return 0
    End Function

End Class
