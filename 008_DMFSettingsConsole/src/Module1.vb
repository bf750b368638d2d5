Imports DMFUtilities
Imports RallaVik.DMF

Module Module1

    ''' <summary>
    ''' WPF windows and WinForms interop need a single-threaded apartment on the main thread.
    ''' </summary>
    <STAThread>
    Public Sub Main()

        ' Enable visual styles
        Application.EnableVisualStyles()

        ' Enable interop with WinForms
        Windows.Forms.Integration.WindowsFormsHost.EnableWindowsFormsInterop()

        ' Set application thread
        ThreadingHelper.ApplicationThread = Threading.Thread.CurrentThread

        ' Set current thread language.
        DMFLanguageCentre.SetLanguageForCurrentThread()

        ' Initialise the application.
        WPFExtensions.DMFApplication.Initialise()

        ' Create the window.
        Dim window As New WPFExtensions.SettingsWindow()

        ' Set title.
        window.Title = $"{WPFExtensions.DMFApplication.GetResourceString("_DMF_BrandNameLong")} {DMFLanguageCentre._Options()}"

        ' Indicate that the window should be centred.
        window.WindowStartupLocation = Windows.WindowStartupLocation.CenterScreen

        ' Display the dialog.
        Dim dialogResult As Boolean? = window.ShowDialog()
        ' A dialog closed without a result (Nothing) counts as not confirmed.
        Dim result As Boolean = dialogResult.HasValue AndAlso dialogResult.Value

        ' Saving also runs when AddServerOnInit is set, even if the dialog was cancelled.
        If window.AddServerOnInit OrElse result Then
            SaveChanges(window)
        End If

    End Sub

    ''' <summary>
    ''' Does nothing unless RequireRefreshServerTree is set, which the window sets on any change of a
    ''' server or an option. The order is: server collection first, then options, then tree
    ''' order.
    ''' </summary>
    Private Sub SaveChanges(window As WPFExtensions.SettingsWindow)

        ' Failures are logged rather than raised, so Main still returns normally.
        Try

            ' Only refresh the tree if required.
            If window.RequireRefreshServerTree Then

                ' Get a list of servers.
                Dim serverList As List(Of ServiceTypes.Server) = window.Servers.ToList

                ' Iterate Sharepoint servers.
                For Each serverNode In serverList

                    ' Get path.
                    Dim serverPath As String = serverNode.path.OriginalString

                    ' Add or remove the server from the server collection based on Search property.
                    Dim server As ServiceTypes.Server = ServerCollection.Current(serverPath)

                    ' Add server if required.
                    If serverNode.search AndAlso server Is Nothing Then

                        ' Add server.
                        ServerCollection.Current.Add(serverNode)

                    ElseIf serverNode.search = False AndAlso Not server Is Nothing Then

                        ' Remove server.
                        ServerCollection.Current.Remove(server)

                    End If

                    ' Update display name (a removed server has none to update).
                    If serverNode.search Then ServerCollection.Current(serverNode.path).WebAppName = ServerUtils.GetServerDisplayName(serverNode.Title, serverNode.path.OriginalString)

                Next

                ' Save users new sharepoint searchRoots.
                ServerCollection.SaveChanges()

                ' Save the settings.
                Dim source As New TaskCompletionSource(Of Boolean)
                ' Starts the save on the dispatcher. It finishes by setting a result on source,
                ' not by returning a task.
                SaveSettingsChangesAsync(source, window)
                ' Blocks until source gets its result. The tree order below is saved whether that
                ' result is True or False.
                WPFExtensions.Utilities.AsyncUtility.RunSync(Function() source.Task)

                ' Need to save the sharepoint tree order.
                window.SaveSharepointTree()

            End If

        Catch ex As Exception

            ' Log the error.
            DMFUtilities.Trace.WriteError($"Error saving Options changes in Outlook {ex}")

        End Try

    End Sub

    Private Sub SaveSettingsChangesAsync(tcs As TaskCompletionSource(Of Boolean), window As WPFExtensions.SettingsWindow)

        ' Save the options changes.
        WPFExtensions.Utilities.DispatcherUtility.Invoke(Async Function()

                                                             ' Exceptions become a False result instead of
                                                             ' propagating, so the waiting caller still gets an
                                                             ' answer.
                                                             Try

                                                                 ' Save options changes.
                                                                 Await window.SaveSettingsChangesAsync()

                                                                 ' Indicate success.
                                                                 tcs.SetResult(True)

                                                             Catch ex As Exception

                                                                 ' Indicate failure.
                                                                 tcs.SetResult(False)

                                                             End Try

                                                         End Function)

    End Sub

End Module
