' Declares a COM interface under a fixed GUID for the dialog, save, resource and UNC-path
' operations, with each string parameter marshalled as a BSTR.
Imports System.Runtime.InteropServices

Namespace WISDOMDMFWrapper
    <Guid("54C96A48-3206-44d6-94F6-520A19D702C2")>
    Public Interface WISDOMDMFWrap
        Sub ShowTreeView()
        Sub SaveFile(<MarshalAs(UnmanagedType.BStr)> filePath As String)
        Function ShowOpenDialog() As String
        Function GetResourceKey(<MarshalAs(UnmanagedType.BStr)> Key As String) As String
        ''' <summary>
        ''' Returns the chosen URL through the ByRef BSTR instead of a return value.
        ''' </summary>
        Sub ShowOpenDialogWithTypes(<MarshalAs(UnmanagedType.BStr)> types As String, <MarshalAs(UnmanagedType.BStr)> typeDescription As String, <MarshalAs(UnmanagedType.BStr)> ByRef selectedItemUrl As String)

        Sub EnsureUncPath(<MarshalAs(UnmanagedType.BStr)> url As String, <MarshalAs(UnmanagedType.BStr)> ByRef uncPath As String)

        Sub EnsureApplication()
    End Interface
End Namespace
