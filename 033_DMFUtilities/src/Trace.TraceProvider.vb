Imports RallaVik.SharePoint.WebServices.Core

Partial Public Class Trace


    Public Class TraceProvider
        Implements ILogger
        Implements RallaVik.SharePoint.Types.ITraceProvider

        Private Sub LogError(message As String) Implements RallaVik.SharePoint.Types.ITraceProvider.WriteError, ILogger.LogError
            Trace.WriteError(message)
        End Sub

        Private Sub LogInformation(message As String) Implements RallaVik.SharePoint.Types.ITraceProvider.WriteInformation, ILogger.LogInformation
            Trace.WriteInformation(message)
        End Sub

        Private Sub LogWarning(message As String) Implements RallaVik.SharePoint.Types.ITraceProvider.WriteWarning, ILogger.LogWarning
            Trace.WriteWarning(message)
        End Sub

    End Class


End Class
