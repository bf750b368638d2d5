Public Class RegistryUtils


    ' copies the entire subtree of "source" under key "destination"
    ' (does nothing if "destination" already exists)
    Public Shared Sub reparent(key As Microsoft.Win32.RegistryKey, source As String, destination As String)
        ' if destination exists, do nothing
        Dim destReg = key.OpenSubKey(destination)

        If (destReg Is Nothing) Then
            ' open source reg
            Dim sourceReg = key.OpenSubKey(source)

            If (sourceReg IsNot Nothing) Then
                ' create destination
                destReg = key.CreateSubKey(destination)

                ' copy source to destination
                copy(sourceReg, destReg)

                ' close keys
                sourceReg.Close()
                destReg.Close()
            End If
        Else
            destReg.Close()
        End If
    End Sub

    Public Shared Sub copy(sourceReg As Microsoft.Win32.RegistryKey, destReg As Microsoft.Win32.RegistryKey)
        ' copy that subtree to "destination"
        ' copy values
        For Each name As String In sourceReg.GetValueNames()
            Dim value As Object = sourceReg.GetValue(name, Nothing, Microsoft.Win32.RegistryValueOptions.DoNotExpandEnvironmentNames)
            destReg.SetValue(name, value, sourceReg.GetValueKind(name))
        Next

        destReg.Flush()

        ' copy children
        For Each child As String In sourceReg.GetSubKeyNames()
            ' open source subkey
            Dim sourceSubkey = sourceReg.OpenSubKey(child, False)

            ' create destination sub-key
            Dim destSubkey = destReg.CreateSubKey(child)

            ' recurse
            copy(sourceSubkey, destSubkey)

            ' close
            destSubkey.Close()
            sourceSubkey.Close()
        Next
    End Sub


    ''' <summary>
    ''' The folder of the user's stored settings files (WindowsUtils.StoreLocation).
    ''' </summary>
    Public Shared Function GetStoreFolder() As String
        Return WindowsUtils.StoreLocation()
    End Function

End Class
