''' <summary>
''' Pairs a display name with a library view name, both taken from the constructor argument;
''' thumbNailView is a shared "Thumbnails" entry.
''' </summary>
Public Class ViewListItem
    Public Shared thumbNailView As New ViewListItem("Thumbnails")
    Private _DisplayName As String
    Public LibaryViewName As Object


    Public Sub New(Name As String)
        _DisplayName = Name
        LibaryViewName = Name
    End Sub

    Public ReadOnly Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
    End Property

End Class
