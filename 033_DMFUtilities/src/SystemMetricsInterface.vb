' Reads the window sizing-frame width from the Windows API through a static wrapper that falls
' back to a fixed value on failure.
Imports System.Diagnostics

Public Class SystemMetricsInterface
    ' Constant definitions
    ' System metric values of SM_CXSIZEFRAME = 32
    Private Declare Function GetSystemMetrics Lib "user32.dll" (nIndex As Integer) As Integer
    Private Const SM_CXSIZEFRAME As Integer = 32

    Public Shared Function CXsizeFrame() As Integer
        Try
            Return GetSystemMetrics(SM_CXSIZEFRAME)
        Catch ex As Exception
            Trace.WriteError(ex)
            Return 4
        End Try
    End Function
End Class
