Imports System.Windows

''' <summary>
''' Carries the grid lengths of the file list pane and the preview pane together.
''' </summary>
Public Class FileListPanelSizes

    Public Property FileList() As GridLength

    Public Property Preview() As GridLength


    Sub New(
           ByVal fileListSize As GridLength,
           ByVal previewPaneSize As GridLength
           )
        MyBase.New()

        FileList = fileListSize
        Preview = previewPaneSize

    End Sub

    ''' <summary>
    ''' Integer sizes become star (proportional) lengths, so New(3, 1) gives the file list three
    ''' shares of the space for each share the preview gets.
    ''' </summary>
    Sub New(
           ByVal fileListSize As Integer,
           ByVal previewPaneSize As Integer
           )

        Me.New(New GridLength(fileListSize, GridUnitType.Star), New GridLength(previewPaneSize, GridUnitType.Star))

    End Sub

End Class
