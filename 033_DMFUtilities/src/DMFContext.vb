' Keeps one shared DMFContext that forwards openLibOrFolder to the manager given at first
' creation; getDMFContext returns Nothing until createDMFContext runs.
Imports System
Imports System.Diagnostics.Debug


Public Class DMFContext
    Private Shared _dmfContextInstance As DMFContext
    Private _contextManager As I_DMFContextManager

    Private Sub New()
    End Sub

    Public Shared Function getDMFContext() As DMFContext
        Return _dmfContextInstance
    End Function

    ''' <summary>
    ''' Only the first call stores a manager; later calls ignore their argument and return the
    ''' existing instance.
    ''' </summary>
    Public Shared Function createDMFContext(ByVal dmfContextManager As I_DMFContextManager) As DMFContext
        If (_dmfContextInstance Is Nothing) Then
            _dmfContextInstance = New DMFContext()
            _dmfContextInstance._contextManager = dmfContextManager
        End If
        Return _dmfContextInstance
    End Function

    Public Sub openLibOrFolder(ByVal filePathAndName As String)
        Me._contextManager.openLibOrFolder(filePathAndName)
    End Sub
End Class
