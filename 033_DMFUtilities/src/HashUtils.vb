' Derives a per-user, per-machine ID from WMI hardware values and the Windows user identity.
' GetUniqueUserMachineID joins the CPU ID, board serial, domain and user name, hashes them with
' HMAC-SHA1 keyed by the board serial, and caches the 40-character hex result in a shared field. A
' failed attempt returns an empty string and is not cached, so the next call tries again.
Imports System.Text
Imports System.Security.Cryptography

Public Class HashUtils
    Private Shared UniqueUserMachineID As String = String.Empty

    ''' <summary>
    ''' Returns the ProcessorId of the first processor instance that reports a non-null one, or an
    ''' empty string if none does.
    ''' </summary>
    Public Shared Function GetCPUId() As String
        Dim sCPUId As String = String.Empty
        Dim sCPUName As String = String.Empty
        Dim objMC As New Management.ManagementClass("Win32_Processor")
        Dim objMOC As Management.ManagementObjectCollection = objMC.GetInstances()
        Dim objMO As Management.ManagementObject

        For Each objMO In objMOC
            '== Only overwrite if blank AND if the current one has a real value
            If (sCPUId = String.Empty) AndAlso (Not IsNothing(objMO.Properties("ProcessorId").Value)) Then
                sCPUId = objMO.Properties("ProcessorId").Value.ToString
            End If
        Next

        Return sCPUId

    End Function

    ''' <summary>
    ''' Reads SerialNumber from the first Win32_BaseBoard instance; with no instance or a null
    ''' serial, the method throws.
    ''' </summary>
    Public Shared Function GetMotherBoardID() As String

        Dim objMOC As Management.ManagementObjectCollection
        Dim objMOCEnum As Management.ManagementObjectCollection.ManagementObjectEnumerator
        Dim objMO As Management.ManagementObject
        Dim objMC As New Management.ManagementClass("Win32_BaseBoard")

        objMOC = objMC.GetInstances()

        objMOCEnum = objMOC.GetEnumerator()
        objMOCEnum.MoveNext()
        objMO = objMOCEnum.Current
        GetMotherBoardID = objMO.Properties("SerialNumber").Value.ToString()

    End Function

    Public Shared Function GetUniqueUserMachineID() As String
        Try
            ' Once cached, the hardware is not queried again for the life of the process.
            If UniqueUserMachineID <> String.Empty Then
                Return UniqueUserMachineID
            End If

            Dim motherboardID As String = GetCPUId() & GetMotherBoardID() &
                                          Environment.UserDomainName & Environment.UserName
            Dim hmacsha1 As New HMACSHA1
            hmacsha1.Key = System.Text.Encoding.ASCII.GetBytes(GetMotherBoardID())
            hmacsha1.ComputeHash(System.Text.Encoding.ASCII.GetBytes(motherboardID))
            Dim sHash As New StringBuilder

            ' The 20-byte HMAC-SHA1 digest becomes 40 upper-case hex characters.
            For i As Int32 = 0 To hmacsha1.Hash.Length - 1
                sHash.Append(hmacsha1.Hash(i).ToString("X2"))
            Next

            UniqueUserMachineID = sHash.ToString()

            Return sHash.ToString()
        Catch ex As Exception
            Trace.WriteWarning("Could not get unique machine/user ID. " + ex.ToString())
            Return String.Empty
        End Try
    End Function
End Class
