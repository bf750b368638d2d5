' Wraps an exception as a log queue item whose message is the exception's full ToString text,
' keeping the original exception.
Imports RallaVik.DMF.ServiceTypes

Public Class ExceptionLogQueueItem
    Inherits LogQueueItem

    Public ReadOnly Property Exception() As Exception

    Public Sub New(exception As Exception, stack As StackFrame(), logLevel As TraceLevel)
        MyBase.New(exception.ToString(), stack, logLevel)
        _Exception = exception
    End Sub
End Class
