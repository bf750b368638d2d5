''' <summary>
''' Shared helpers: an exact match test for the string UniformResourceLocator, and two lookups that
''' give a file's creation or last-write time as a round-trip ISO 8601 string.
''' </summary>
Public Class FileUtils

    Shared Function HasUniformResourceLocator(ByVal s As String) As Boolean
        If s = "UniformResourceLocator" Then
            Return True
        End If
        Return False
    End Function

    Shared Function GetFileCreated(ByVal sFileName As String) As String
        Try
            ' A missing file and any exception both give an empty string, so a caller cannot tell
            ' the two apart; the local time from the file system is what gets formatted.
            If IO.File.Exists(sFileName) Then
                GetFileCreated = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(IO.File.GetCreationTime(sFileName))
            Else
                GetFileCreated = ""
            End If
        Catch ex As Exception
            GetFileCreated = ""
        End Try
    End Function

    Shared Function GetFileModified(ByVal sFileName As String) As String
        Try
            If IO.File.Exists(sFileName) Then
                GetFileModified = RallaVik.SharePoint.Types.Utilities.DateTimeUtility.ToRoundtripISO8601String(IO.File.GetLastWriteTime(sFileName))
            Else
                GetFileModified = ""
            End If
        Catch ex As Exception
            GetFileModified = ""
        End Try
    End Function

End Class
