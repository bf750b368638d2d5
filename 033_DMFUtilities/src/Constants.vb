''' <summary>
''' Names and values the local service (023) uses with SharePoint list items and its cache keys.
''' </summary>
Public Class Constants
    Public Const ForwardSlash As Char = "/"c
    Public Const WebUrl As String = "WebUrl"
    Public Const Title As String = "Title"
    Public Const FileLeafRef As String = "FileLeafRef"
    Public Const VERSION_15_MAJOR As Integer = 15
End Class
