''' <summary>
''' Exposes one process-wide Random instance, created once, through the shared Rand property.
''' </summary>
Public Class MathUtils
    Private Shared ReadOnly s_rnd As Random = New Random
    Public Shared ReadOnly Property Rand() As Random
        Get
            Return s_rnd
        End Get
    End Property
End Class
