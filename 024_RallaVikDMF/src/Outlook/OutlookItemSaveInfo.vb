' Holds a map of saved file paths whose keys compare case-insensitively. Both constructors create
' a new dictionary, so later changes to a passed-in map do not show here, and keys in it that
' differ only by case make the constructor throw.
Imports RallaVik.DMF.Extensibility.Email
Imports System.Collections.Generic

Namespace Outlook

    Public Class OutlookItemSaveInfo : Implements IOutlookItemSaveInfo
        Public ReadOnly Property FilePaths As IDictionary Implements IOutlookItemSaveInfo.FilePaths

        Public Sub New()
            _FilePaths = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub New(filePaths As IDictionary(Of String, String))
            _FilePaths = New Dictionary(Of String, String)(filePaths, StringComparer.OrdinalIgnoreCase)
        End Sub
    End Class
End Namespace
