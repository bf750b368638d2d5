''' <summary>
''' A NullReferenceException subtype that also carries a server URL; the URL is set in the
''' constructor and can be read but not changed from outside the class.
''' </summary>
Public Class NullServerException
    Inherits NullReferenceException
    Sub New(message As String, url As String)
        MyBase.New(message)
        _ServerUrl = url
    End Sub
    Private _ServerUrl As String
    Public Property ServerUrl As String
        Get
            Return _ServerUrl
        End Get
        Private Set(value As String)
            _ServerUrl = value
        End Set
    End Property
End Class
