''' <summary>
''' Base type whose subclasses return adjusted settings for an event location.
''' </summary>
Public MustInherit Class DMFPipeHelper
    Public MustOverride Function RedefineActionXML(ByVal sEventLocation As String, ByVal oSettings As RallaVikSettings) As RallaVikSettings
End Class
