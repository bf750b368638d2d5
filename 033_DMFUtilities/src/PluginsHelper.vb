' Finds and loads plugin assemblies from a Plugins folder. GetPluginsDirectory chooses the base
' folder, GetPluginAssemblies loads each DLL there, and IsPluginAssembly keeps only those that
' export a class implementing an interface named IAdpClientProvider.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection

Public Class PluginsHelper
    ''' <summary>
    ''' Returns the physical path of DLL Plugins folder.
    ''' </summary>
    ''' <returns>String</returns>
    Public Shared Function GetPluginsDirectory() As String
        Dim result As String = String.Empty

        ' If RallaVik.DMF.dll sits in the application base folder, plugins live under that folder.
        ' Otherwise they live next to this assembly, so "C:\App\Lib\x.dll" gives
        ' "C:\App\Lib\Plugins".
        If File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RallaVik.DMF.dll")) Then
            result = AppDomain.CurrentDomain.BaseDirectory
        Else
            ' Cutting at the last backslash leaves no trailing separator, while BaseDirectory has
            ' one; Path.Combine below handles both forms.
            result = Assembly.GetExecutingAssembly().Location.Substring(0, Assembly.GetExecutingAssembly().Location.LastIndexOf("\"))
        End If

        result = Path.Combine(result, "Plugins")

        Return result
    End Function

    Public Shared Function GetPluginAssemblies() As List(Of Assembly)
        Dim pluginsPath As String = GetPluginsDirectory()
        Dim assemblies As New List(Of Assembly)()

        If IO.Directory.Exists(pluginsPath) Then
            ' Only the top level of the folder is scanned, so DLLs in subfolders are never
            ' considered.
            Dim dllFiles() As String = IO.Directory.GetFiles(pluginsPath, "*.dll")
            For Each file As String In dllFiles
                Try
                    ' LoadFrom has already loaded the DLL into the AppDomain even when
                    ' IsPluginAssembly rejects it, and a DLL that fails to load or to list its
                    ' types is skipped silently.
                    Dim candidate As Assembly = Assembly.LoadFrom(file)
                    If IsPluginAssembly(candidate) Then
                        assemblies.Add(candidate)
                    End If
                Catch
                End Try
            Next file
        End If

        Return assemblies
    End Function

    Private Shared Function IsPluginAssembly(file As Assembly) As Boolean
        For Each t As Type In file.GetExportedTypes()
            ' The interface is matched by simple name with case ignored, not by type identity, so
            ' any interface with that name qualifies.
            If t.IsClass AndAlso t.GetInterface("IAdpClientProvider", True) IsNot Nothing Then
                Return True
            End If
        Next t

        Return False
    End Function
End Class
