Imports RallaVik.SharePoint.WebServices.Core

Partial Public Class Trace


    ''' <summary>
    ''' Sends ILogger error, information and warning messages to the matching Trace write methods.
    ''' The implementing methods are private, so they are reached only through the interface.
    ''' </summary>
    Public Class TraceProvider
        Implements RallaVik.SharePoint.Types.ITraceProvider
        Implements ILogger

        Private Sub LogError(ByVal message As String) Implements ILogger.LogError
            Trace.WriteError(message)
        End Sub

        Private Sub LogInformation(ByVal message As String) Implements ILogger.LogInformation
            Trace.WriteInformation(message)
        End Sub

        Private Sub LogWarning(ByVal message As String) Implements ILogger.LogWarning
            Trace.WriteWarning(message)
        End Sub
    End Class


End Class
