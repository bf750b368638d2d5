''' <summary>
''' Contract for an object that opens a library or folder from a URL string.
''' </summary>
Public Interface I_DMFContextManager
    Sub openLibOrFolder(url As String)
End Interface
