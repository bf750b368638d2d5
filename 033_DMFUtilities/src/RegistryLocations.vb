''' <remarks>
''' This class is intentionally setup to have registry paths in one file.
''' </remarks>
Public Class RegistryLocations

    ''' <summary>
    ''' These two must stay above the path fields, because shared initializers run in textual
    ''' order. Moved below, they would still be Nothing and the paths would be built with empty
    ''' names.
    ''' </summary>
    Private Shared companyName As String = "RallaVik"
    Private Shared productName As String = "DMF"
    ''' <summary>
    ''' Paths are relative to a registry hive; Software\Policies is the branch where Group
    ''' Policy settings are written.
    ''' </summary>
    Public Shared _policyRoot As String = "Software\Policies\" & companyName & "\" & productName
    Public Shared _softwareRoot As String = "Software\" & companyName & "\" & productName
    Public Shared _rootBranch As String = companyName & "\" & productName
    ''' <summary>
    ''' Used by the installation package to store values prior to an upgrade.
    ''' </summary>
    Public Shared _backupLocation As String = "Software\" & companyName & "\" & productName & "_BACKUP"

    Public Shared ReadOnly Property policyRoot() As String
        Get
            Return _policyRoot
        End Get
    End Property
    Public Shared ReadOnly Property softwareRoot() As String
        Get
            Return _softwareRoot
        End Get
    End Property
    Public Shared ReadOnly Property rootBranch() As String
        Get
            Return _rootBranch
        End Get
    End Property
    Public Shared ReadOnly Property backupLocation() As String
        Get
            Return _backupLocation
        End Get
    End Property

End Class
