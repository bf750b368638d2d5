Imports System.IO
Imports System.Text

''' <summary>
''' The data of items dragged out of Outlook (a WPF or Windows Forms data object): "FileGroupDescriptor" and
''' "FileGroupDescriptorW" give the dragged files' names (read from the descriptor's FILEDESCRIPTOR records),
''' "FileContents" the files' contents as memory streams; other formats come from the data object itself.
''' </summary>
Public Class OutlookDataObject

    Private ReadOnly _data As Object

    Public Sub New(dataObject As Object)
        _data = dataObject
    End Sub

    Public Function GetData(format As String) As Object
        Select Case format
            Case "FileGroupDescriptor", "FileGroupDescriptorW"
                Return ReadFileNames(TryCast(_data.GetData(format), MemoryStream), format.EndsWith("W"))
            Case "FileContents"
                Dim contents As Object = _data.GetData(format)
                If TypeOf contents Is MemoryStream() Then Return contents
                If TypeOf contents Is MemoryStream Then Return New MemoryStream() {CType(contents, MemoryStream)}
                Return New MemoryStream() {}
            Case Else
                Return _data.GetData(format)
        End Select
    End Function

    ''' <summary>A descriptor is a count (4 bytes) then one record per file: 72 bytes of header, then the name (260 characters).</summary>
    Private Shared Function ReadFileNames(descriptor As MemoryStream, unicode As Boolean) As String()
        If descriptor Is Nothing Then Return New String() {}
        Dim bytes As Byte() = descriptor.ToArray()
        Dim count As Integer = BitConverter.ToInt32(bytes, 0)
        Dim charSize As Integer = If(unicode, 2, 1)
        Dim recordSize As Integer = 72 + 260 * charSize
        Dim names(count - 1) As String
        For i As Integer = 0 To count - 1
            Dim offset As Integer = 4 + i * recordSize + 72
            Dim name As String = If(unicode, Encoding.Unicode.GetString(bytes, offset, 520), Encoding.Default.GetString(bytes, offset, 260))
            names(i) = name.Substring(0, If(name.IndexOf(ChrW(0)) < 0, name.Length, name.IndexOf(ChrW(0))))
        Next
        Return names
    End Function

End Class
