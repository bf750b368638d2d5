Imports RallaVik.SharePoint.WebServices.Core

Partial Public Class Trace


    Public Class TraceProvider
        Implements ILogger
        Implements RallaVik.SharePoint.Types.ITraceProvider

        Private Sub LogError(message As String) Implements RallaVik.SharePoint.Types.ITraceProvider.LogError
            Trace.WriteError(message)
        End Sub

        Private Sub LogInformation(message As String) Implements RallaVik.SharePoint.Types.ITraceProvider.LogInformation
            Trace.WriteInformation(message)
        End Sub

        Private Sub LogWarning(message As String) Implements RallaVik.SharePoint.Types.ITraceProvider.LogWarning
            Trace.WriteWarning(message)
        End Sub

    End Class


End Class
