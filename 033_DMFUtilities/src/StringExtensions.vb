Imports System.Runtime.CompilerServices

''' <summary>
''' DMFStringProcessing's URL and version helpers as extension methods, as 022 and 023 call them.
''' </summary>
Public Module StringExtensions
    <Extension()>
    Public Function GetPathAuthority(path As String) As String
        Return DMFStringProcessing.GetPathAuthority(path)
    End Function

    <Extension()>
    Public Function GetMajorVersion(version As String) As String
        Return DMFStringProcessing.GetMajorVersion(version)
    End Function
End Module
