''' <summary>
''' Holds a saved favourite location: server, site, list, library, folder and type as public fields,
''' plus a title. It counts as a file location only when Library is neither null nor empty.
''' </summary>
Public Class Favorite : Implements FavoriteItem
    Private _title As String
    Public Library As String
    Public ListName As String
    Public Server As String
    Public site As String
    Public Type As String
    Public Folder As String
    Public Property Title() As String Implements FavoriteItem.Title
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property
    Public ReadOnly Property IsFileLocation() As Boolean Implements FavoriteItem.IsFileLocation
        Get
            Return Not String.IsNullOrEmpty(Library)
        End Get
    End Property
End Class
