Imports System.Net
Imports RallaVik.SharePoint.WebServices.Core

''' <summary>
''' Holds functional properties for RallaVik, mainly shared values that exist between different RallaVik apps.
''' 
''' Has great potential for expansion.
''' </summary>
''' <remarks></remarks>
Public Class CommonFunctions
    Private Shared _settings As RallaVikSettings
    Friend Shared allCredentials As New Dictionary(Of String, ICredentials)

    ''' <summary>
    ''' Returns currently saved RallaVik settings
    ''' </summary>
    ''' <returns>RallaVikSettings if settings had been initialized (via LorneLor.CommonFunctions.saveSettings)</returns>
    ''' <remarks></remarks>
    Public Shared Function getSettings() As RallaVikSettings
        ' This throws rather than returning Nothing; check settingsInitialized first.
        If _settings Is Nothing Then
            Throw New System.Exception("Settings not initialised.  Initialise settings from your application and then use LorneLor.CommonFunctions.saveSettings.")
        End If
        Return _settings
    End Function

    ''' <summary>
    ''' Saves RallaVik settings
    ''' </summary>
    ''' <param name="settings">RallaVik settings</param>
    ''' <remarks></remarks>
    Public Shared Sub saveSettings(settings As RallaVikSettings)
        ' Nothing is ignored, so saved settings cannot be cleared through this call.
        If settings Is Nothing Then
            Return
        End If
        _settings = settings
    End Sub

    ''' <summary>
    ''' Checks if settings have been initialized (via LorneLor.CommonFunctions.saveSettings)
    ''' </summary>
    ''' <returns>True when settings have been already initialized, else false</returns>
    ''' <remarks></remarks>
    Public Shared Function settingsInitialized() As Boolean
        Return _settings IsNot Nothing
    End Function

    ''' <summary>
    ''' Prompt for password
    ''' </summary>
    ''' <param name="serverPath">Password server</param>
    ''' <returns>Credential</returns>
    ''' <remarks></remarks>
    Public Shared Function promptPassword(serverPath As String) As CredentialCache

        Dim credentialCache As New CredentialCache
        Dim credentials As NetworkCredential = Global.RallaVik.SharePoint.WebServices.Core.CredentialPrompt.GetCredential(serverPath)
        ' With no credential, nothing is stored and the caller gets Nothing.
        If credentials Is Nothing Then
            Return Nothing
        End If

        saveCredentials(serverPath, credentials)

        ' A malformed or relative server path throws here, after the credential has already been
        ' stored in allCredentials.
        Dim URI As New Uri(serverPath)
        credentialCache.Remove(URI, "Digest")
        credentialCache.Remove(URI, "Basic")
        credentialCache.Remove(URI, "NTLM")
        credentialCache.Remove(URI, "Kerberos")
        ' The same credential is registered under all four schemes, so whichever scheme the server
        ' challenges with finds it.
        credentialCache.Add(URI, "Digest", credentials)
        credentialCache.Add(URI, "Basic", credentials)
        credentialCache.Add(URI, "NTLM", credentials)
        credentialCache.Add(URI, "Kerberos", credentials)
        WindowsAuthentication.SaveCredentials(serverPath, credentialCache)
        Return credentialCache
    End Function

    Public Shared Sub saveCredentials(serverPath As String, creds As ICredentials)
        ' Keys compare exactly and case-sensitively, so one server written two ways gets two
        ' entries; a repeat prompt replaces the earlier credential.
        If allCredentials.ContainsKey(serverPath) Then
            allCredentials(serverPath) = creds
            Return
        End If
        allCredentials.Add(serverPath, creds)
    End Sub

    Public Shared Function getCredentials(serverURL As String) As ICredentials
        If allCredentials.ContainsKey(serverURL) Then
            Return allCredentials(serverURL)
        End If
        Return Nothing
    End Function

End Class
