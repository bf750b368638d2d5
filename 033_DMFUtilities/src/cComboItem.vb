''' <summary>
''' Pairs a display string with a value string, plus an optional tag object, for one combo entry;
''' ToString returns Display, so a list shows the display text.
''' </summary>
Public Class cComboItem
    Public Property Tag As Object
    Public Property Display As String
    Public Property Value As String

    Public Sub New(sDisplay As String, sValue As String)
        Me.Display = sDisplay
        Me.Value = sValue
    End Sub
    'overload so can use strings directly without objects in loadcombo() 
    Public Overrides Function ToString() As String
        Return Me.Display
    End Function
    Public Sub New(sDisplay As String, sValue As String, intag As Object)
        Me.Display = sDisplay
        Me.Value = sValue
        Me.Tag = intag
    End Sub

End Class
