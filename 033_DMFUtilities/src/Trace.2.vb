Imports System.Globalization.CultureInfo
Imports RallaVik.SharePoint.WebServices.Core

Partial Public Class Trace

#Region "    Implementations"

    ''' <summary>
    ''' Adapts the enclosing Trace class to ILogger, so code holding only the interface writes
    ''' through Trace.
    ''' </summary>
    Public Class TraceProvider
        Implements RallaVik.SharePoint.Types.ITraceProvider, ILogger

        ''' <summary>
        ''' Private members are reachable only through an ILogger reference; each passes its message
        ''' unchanged to the matching Trace method.
        ''' </summary>
        Private Sub LogError(message As String) Implements ILogger.LogError
            Trace.WriteError(message)
        End Sub

        Private Sub LogWarning(message As String) Implements ILogger.LogWarning
            Trace.WriteWarning(message)
        End Sub

        ''' <summary>
        ''' Each of the three severities keeps its own Trace method.
        ''' </summary>
        Private Sub LogInformation(message As String) Implements ILogger.LogInformation
            Trace.WriteInformation(message)
        End Sub

    End Class

#End Region

End Class
