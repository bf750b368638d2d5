' Reads and writes per-user settings under HKEY_CURRENT_USER, keeping options, preferences and
' per-server values in separate subkeys. Policy keys under Software\Policies take precedence.
' GetSetting returns a policy value when one exists and reports this through its ByRef flag, and
' the server list puts policy servers ahead of user servers. Policy keys are only ever opened
' read-only. Most methods open a key, do one read or write and close it in Finally, swallowing
' exceptions, so a failed read gives Nothing or what was gathered so far, and a failed write has
' no effect.
Imports System.Collections.Specialized
Imports System.Linq
Imports Microsoft.Win32

Public Class RegistryInterface
    ''' <summary>
    ''' User-owned keys, created on first write by the Set methods.
    ''' </summary>
    Private Const UserOptionsPath As String = "Software\RallaVik\DMF\UserOptions"
    Private Const UserServersPath As String = "Software\RallaVik\DMF\Servers"
    ''' <summary>
    ''' Policy mirrors of the options and servers keys, read by the policy lookups below.
    ''' </summary>
    Private Const UserOptionsPolicyPath As String = "Software\Policies\RallaVik\DMF\UserOptions"
    Private Const UserServersPolicyPath As String = "Software\Policies\RallaVik\DMF\Servers"
    ''' <summary>
    ''' Preferences have no policy mirror, so GetPreference and SetPreference never consult policy.
    ''' </summary>
    Private Const UserPreferencesPath As String = "Software\RallaVik\DMF\Preferences"

    ''' <summary>
    ''' Returns Nothing when the key or value is missing or the read fails; otherwise the stored
    ''' registry type comes back, for example Integer for a DWORD and String for a string value.
    ''' </summary>
    Public Shared Function GetPreference(name As String) As Object
        Dim value As Object = Nothing
        Dim key As RegistryKey = Nothing

        Try
            key = Registry.CurrentUser.OpenSubKey(UserPreferencesPath, False)

            If key IsNot Nothing Then
                value = key.GetValue(name)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Creates the preferences key on first write. SetValue picks the registry kind from the .NET
    ''' type, so writing 1 and later "1" replaces a DWORD with a string value.
    ''' </summary>
    Public Shared Sub SetPreference(name As String, value As Object)
        Dim key As RegistryKey = Nothing

        Try
            ' The key is opened writable first, and CreateSubKey is reached only when the key does
            ' not exist yet.
            key = Registry.CurrentUser.OpenSubKey(UserPreferencesPath, True)

            If key Is Nothing Then
                key = Registry.CurrentUser.CreateSubKey(UserPreferencesPath)
            End If

            If key IsNot Nothing Then
                key.SetValue(name, value)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' isPolicy tells the caller where the value came from. Example: with policy AutoSave=0 and
    ''' user AutoSave=1 the result is 0 with isPolicy True; with no policy value it is 1 with
    ''' isPolicy False.
    ''' </summary>
    Public Shared Function GetSetting(name As String, ByRef isPolicy As Boolean) As Object
        Dim value As Object = Nothing
        Dim key As RegistryKey = Nothing

        Try
            value = GetPolicySetting(name)

            If value IsNot Nothing Then
                isPolicy = True
            Else
                isPolicy = False
                ' Reached only when policy holds nothing for the name; a policy value of any
                ' content, even 0 or an empty string, hides the user's setting.
                key = Registry.CurrentUser.OpenSubKey(UserOptionsPath, False)

                If key IsNot Nothing Then
                    value = key.GetValue(name)
                End If
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

        Return value
    End Function

    Private Shared Function GetPolicySetting(name As String) As Object
        Dim value As Object = Nothing
        Dim key As RegistryKey = Nothing

        Try
            key = Registry.CurrentUser.OpenSubKey(UserOptionsPolicyPath, False)

            If key IsNot Nothing Then
                value = key.GetValue(name)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Writes only the user key; a policy value with the same name still wins in GetSetting, so
    ''' this write may have no visible effect.
    ''' </summary>
    Public Shared Sub SetSetting(name As String, value As Object)
        Dim key As RegistryKey = Nothing

        Try
            key = Registry.CurrentUser.OpenSubKey(UserOptionsPath, True)

            If key Is Nothing Then
                key = Registry.CurrentUser.CreateSubKey(UserOptionsPath)
            End If

            If key IsNot Nothing Then
                key.SetValue(name, value)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
    End Sub

    Public Shared Function GetServerSetting(serverName As String, name As String) As Object
        Dim value As Object = Nothing
        Dim key As RegistryKey = Nothing
        ' Each server has its own subkey named after serverName, so server 'alpha' reads from the
        ' 'alpha' subkey under the user servers key.
        Dim path As String = UserServersPath + "\" + serverName

        Try
            key = Registry.CurrentUser.OpenSubKey(path, False)

            If key IsNot Nothing Then
                value = key.GetValue(name)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Creates the server's subkey on first write, in the same way SetSetting does for options.
    ''' </summary>
    Public Shared Sub SetServerSetting(serverName As String, name As String, value As Object)
        Dim key As RegistryKey = Nothing
        Dim path As String = UserServersPath + "\" + serverName

        Try
            key = Registry.CurrentUser.OpenSubKey(path, True)

            If key Is Nothing Then
                key = Registry.CurrentUser.CreateSubKey(path)
            End If

            If key IsNot Nothing Then
                key.SetValue(name, value)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' DeleteSubKey throws when the server subkey is missing or has child keys; the exception is
    ''' swallowed, so in those cases the call leaves the registry unchanged.
    ''' </summary>
    Public Shared Sub RemoveServer(serverName As String)
        Dim key As RegistryKey = Nothing

        Try
            key = Registry.CurrentUser.OpenSubKey(UserServersPath, True)

            If key IsNot Nothing Then
                key.DeleteSubKey(serverName)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Lists policy servers first, by their ServerName values, then appends user subkey names not
    ''' already present. Example: a policy entry with ServerName 'alpha' and user subkeys 'alpha'
    ''' and 'beta' give ['alpha', 'beta']. StringCollection.Contains compares case-sensitively, so a
    ''' user subkey 'ALPHA' would be added as well.
    ''' </summary>
    Public Shared Function GetServerNames() As StringCollection
        Dim userServersKey As RegistryKey = Nothing
        Dim policyServersKey As RegistryKey = Nothing
        Dim result As New StringCollection()

        'temp vars for opened current server key and server name value
        '(check policy server names first and add to result)
        Dim serverKey As RegistryKey = Nothing
        Dim serverNameObj As Object = Nothing

        Try
            userServersKey = Registry.CurrentUser.OpenSubKey(UserServersPath, False)
            policyServersKey = Registry.CurrentUser.OpenSubKey(UserServersPolicyPath, False)

            If policyServersKey IsNot Nothing Then
                ' Policy subkey names themselves are not listed; only their ServerName values
                ' count, and subkeys without one are skipped.
                For Each subKeyName As String In policyServersKey.GetSubKeyNames()
                    serverKey = policyServersKey.OpenSubKey(subKeyName, False)

                    'read "serverName" value
                    serverNameObj = serverKey.GetValue("ServerName", Nothing)

                    If serverNameObj IsNot Nothing Then
                        result.Add(Convert.ToString(serverNameObj))
                    End If

                    serverNameObj = Nothing

                    If serverKey IsNot Nothing Then
                        serverKey.Close()
                    End If
                Next
            End If

            If userServersKey IsNot Nothing Then
                For Each subKeyName As String In userServersKey.GetSubKeyNames
                    If Not result.Contains(subKeyName) Then
                        result.Add(subKeyName)
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            If userServersKey IsNot Nothing Then
                userServersKey.Close()
            End If

            If policyServersKey IsNot Nothing Then
                policyServersKey.Close()
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' True when some policy server subkey has a ServerName equal to serverName, ignoring case; the
    ''' key that FindPolicyServerKey opened is closed here.
    ''' </summary>
    Public Shared Function IsPolicyServer(serverName As String) As Boolean
        Dim key As RegistryKey = FindPolicyServerKey(serverName)

        If key IsNot Nothing Then
            key.Close()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The policy server is found by its ServerName value rather than by subkey name, and name is
    ''' then read from that subkey.
    ''' </summary>
    Public Shared Function GetPolicyServerSetting(serverName As String, name As String) As Object
        Dim value As Object = Nothing
        Dim key As RegistryKey = Nothing

        Try
            key = FindPolicyServerKey(serverName)

            If key IsNot Nothing Then
                value = key.GetValue(name)
            End If
        Catch ex As Exception
        Finally
            If key IsNot Nothing Then
                key.Close()
            End If
        End Try

        Return value
    End Function

    ''' <summary>
    ''' Returns the matching policy server subkey still open, and the caller owns it and must close
    ''' it; non-matching subkeys are closed as the loop moves on.
    ''' </summary>
    Private Shared Function FindPolicyServerKey(serverName As String) As RegistryKey
        Dim policyServersKey As RegistryKey = Nothing
        Dim currentServerKey As RegistryKey = Nothing
        Dim currentServerNameObj As Object = Nothing

        Try
            policyServersKey = Registry.CurrentUser.OpenSubKey(UserServersPolicyPath, False)

            If policyServersKey IsNot Nothing Then
                For Each subKeyName As String In policyServersKey.GetSubKeyNames()
                    currentServerKey = policyServersKey.OpenSubKey(subKeyName, False)

                    'read "serverName" value
                    currentServerNameObj = currentServerKey.GetValue("ServerName", Nothing)

                    'if found - return
                    If currentServerNameObj IsNot Nothing AndAlso _
                     Convert.ToString(currentServerNameObj).Equals(serverName, StringComparison.InvariantCultureIgnoreCase) Then
                        ' Returning here skips the Close below for this key, while Finally still
                        ' closes the parent policy servers key but not the returned child.
                        Return currentServerKey
                    End If

                    currentServerNameObj = Nothing

                    If currentServerKey IsNot Nothing Then
                        currentServerKey.Close()
                    End If
                Next
            End If
        Catch ex As Exception
        Finally
            If policyServersKey IsNot Nothing Then
                policyServersKey.Close()
            End If
        End Try

        Return Nothing
    End Function
End Class
