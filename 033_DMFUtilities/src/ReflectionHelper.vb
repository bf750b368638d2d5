' Locates and loads the application's assemblies and creates objects from them by type name.
' GetAssemblyPath resolves the folder that holds the application DLLs. LoadAssembly tries that
' folder first and falls back to GetDmsInstallLocation. That method tries the registry Location
' value in the 32-bit view and then the 64-bit view, then the Windows Installer product whose
' package carries a fixed upgrade code, and finally GetAssemblyPath. The last two methods load
' fixed-name DLLs from GetAssemblyPath with no fallback.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports RallaVik.DMF
Imports Microsoft.Deployment.WindowsInstaller
Imports Microsoft.Win32

Public Class ReflectionHelper
    ''' <summary>
    ''' Uses the parameterless constructor; Assembly.CreateInstance returns Nothing when no type
    ''' with that full name exists in the assembly.
    ''' </summary>
    Public Shared Function GetObject(assembly As Assembly, classAndNamespace As String) As Object
        Return assembly.CreateInstance(classAndNamespace)
    End Function

    Public Shared Function GetObject(assembly As Assembly, classAndNamespace As String, args As List(Of Object)) As Object
        ' The type name is matched case-sensitively because ignoreCase is False, and args are
        ' matched to a constructor by their count and types.
        Return assembly.CreateInstance(classAndNamespace, False, BindingFlags.CreateInstance, Nothing, args.ToArray(), Nothing, Nothing)
    End Function

    Public Shared Function GetAssemblyPath() As String
        Dim result As String = String.Empty

        ' This is the same marker-file test as PluginsHelper.GetPluginsDirectory: when the marker
        ' DLL is in the base folder, that folder is the answer.
        If File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RallaVik.DMF.dll")) Then
            result = AppDomain.CurrentDomain.BaseDirectory
        Else
            Dim location = System.Reflection.Assembly.GetExecutingAssembly().Location
            ' Finds the last directory separator. The folder comes back without a trailing
            ' separator, while BaseDirectory ends in one.
            result = location.Substring(0, location.LastIndexOf(Path.DirectorySeparatorChar))
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing when both locations fail; the first failure is logged only as a warning and
    ''' the second as an error.
    ''' </summary>
    Public Shared Function LoadAssembly(assemblyName As String) As Assembly
        Try
            Return System.Reflection.Assembly.LoadFrom(Path.Combine(GetAssemblyPath(), assemblyName))
        Catch ex As Exception
            Try
                Trace.WriteWarning("Could not load assembly '" + assemblyName + "' from '" + GetAssemblyPath() + "'. Trying install path...")
                Return System.Reflection.Assembly.LoadFrom(Path.Combine(ReflectionHelper.GetDmsInstallLocation(), assemblyName))
            Catch ex2 As Exception
                Trace.WriteError("Could not load assembly '" + assemblyName + "' from '" + ReflectionHelper.GetDmsInstallLocation() + "'.")
            End Try
        End Try

        Return Nothing
    End Function

    ''' <summary>Get the root install folder of the DMF application</summary>
    Public Shared Function GetInstallLocationFromRegistry() As String
        ' The 32-bit view is read first, and only an empty or whitespace result moves the lookup
        ' on to the 64-bit view.
        Dim location As String = GetInstallLocationFromRegistry(RegistryView.Registry32)
        If Not String.IsNullOrWhiteSpace(location) Then
            Return location
        End If

        Return GetInstallLocationFromRegistry(RegistryView.Registry64)
    End Function

    Private Shared Function GetInstallLocationFromRegistry(view As RegistryView) As String
        Try
            Using regBase As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                Using regKey As RegistryKey = regBase.OpenSubKey(RegistryLocations.softwareRoot)
                    ' regKey is Nothing when the subkey is absent, and TryCast gives Nothing for a
                    ' missing or non-string value; appending String.Empty turns either case into
                    ' an empty string, so this method never returns Nothing.
                    Return TryCast(regKey?.GetValue("Location"), String) & String.Empty
                End Using
            End Using
        Catch
            Return String.Empty
        End Try
    End Function

    Public Shared Function GetDmsInstallLocation() As String
        Dim location As String = GetInstallLocationFromRegistry()
        If Not String.IsNullOrWhiteSpace(location) Then
            Return location
        End If

        ' A fixed upgrade code compared against the UpgradeCode property of each installed
        ' product's package.
        Dim upgradeCode = Guid.Parse("ACEC75EB-81A8-4D1E-9141-79ED8865D44B")

        ' Get all of the products that match the upgrade code.
        Dim pi As ProductInstallation = (From p In ProductInstallation.AllProducts
                                         Where ReflectionHelper.GetPackageUpgradeCode(p) = upgradeCode).FirstOrDefault()

        ' pi is Nothing when no product matches, which gives a Nothing location and falls through
        ' to GetAssemblyPath.
        location = pi?.InstallLocation
        If Not String.IsNullOrWhiteSpace(location) Then
            Return location
        End If

        Return GetAssemblyPath()
    End Function

    ''' <summary>
    ''' Reads UpgradeCode from the product's cached local package; a missing package or any read
    ''' error gives Guid.Empty, which never equals the fixed code above.
    ''' </summary>
    Private Shared Function GetPackageUpgradeCode(pi As ProductInstallation) As Guid
        Dim sVal As String = String.Empty

        Try
            If Not IsNothing(pi.LocalPackage) Then
                Using im As New Package.InstallPackage(pi.LocalPackage, DatabaseOpenMode.ReadOnly)
                    sVal = im.Property("UpgradeCode")
                End Using
            End If
        Catch ex As Exception
            ' supress
        End Try

        If String.IsNullOrEmpty(sVal) Then Return Guid.Empty

        ' A property value that is not a valid GUID makes Guid.Parse throw here, outside the Try,
        ' and the exception leaves through the query in GetDmsInstallLocation.
        Return Guid.Parse(sVal)
    End Function

    Public Shared Function GetDmsOutlookCoreAssembly() As Assembly
        ' The DLL is loaded only from GetAssemblyPath, with none of LoadAssembly's fallback, so a
        ' missing file throws to the caller.
        Return System.Reflection.Assembly.LoadFrom(Path.Combine(GetAssemblyPath(), "Rallavik.DMF.OutlookCore.dll"))
    End Function

    Public Shared Function GetOutlookSharedAssembly() As Assembly
        Return System.Reflection.Assembly.LoadFrom(Path.Combine(GetAssemblyPath(), "Rallavik.DMF.OutlookShared.dll"))
    End Function
End Class
