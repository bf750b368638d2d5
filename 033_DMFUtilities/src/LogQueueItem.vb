' Holds one log entry: the message text, the captured stack frames and a trace level, all set in
' the constructor and exposed through read-only properties.
Imports RallaVik.DMF.ServiceTypes

Public Class LogQueueItem
    Sub New(logMessage As String, stack As StackFrame(), logLevel As RallaVik.DMF.ServiceTypes.TraceLevel)
        _Message = logMessage
        ' The array reference is stored as it is, so later changes to its elements show through
        ' CallStack.
        _CallStack = stack
        _Level = logLevel
    End Sub
    Private _Message As String
    Public ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property
    Private _CallStack As StackFrame()
    Public ReadOnly Property CallStack As StackFrame()
        Get
            Return _CallStack
        End Get
    End Property
    Private _Level As RallaVik.DMF.ServiceTypes.TraceLevel
    Public ReadOnly Property Level As RallaVik.DMF.ServiceTypes.TraceLevel
        Get
            Return _Level
        End Get
    End Property

End Class
