''' <summary>
''' Groups file paths that are duplicates, keyed by a shared hash value or by an ID field's value.
''' DuplicateLocation pairs a list path with a file name.
''' </summary>
Public Class FileDuplicates
    ''' <summary>
    ''' Starts as an empty list, so callers can add paths without a null check.
    ''' </summary>
    Public Property Files As List(Of String) = New List(Of String)
End Class

Public Class HashDuplicates : Inherits FileDuplicates

    Public Property HashValue As String

    Public Sub New(hashvalue As String)
        Me.HashValue = hashvalue
    End Sub
End Class

Public Class IDDuplicates : Inherits FileDuplicates

    Public Property IDField As String
    Public Property IDFieldValue As String

    Public Sub New(idfield As String, fieldvalue As String)
        Me.IDField = idfield
        Me.IDFieldValue = fieldvalue
    End Sub
End Class

Public Class DuplicateLocation

    Public Property ListPath As String
    Public Property FileName As String

    Public Sub New(path As String, name As String)
        Me.ListPath = path
        Me.FileName = name
    End Sub
End Class
