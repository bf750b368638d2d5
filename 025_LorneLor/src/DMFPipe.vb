Imports Aspose.Words
Imports RallaVik.DMF.WPFExtensions.Windows
Imports System.ComponentModel
Imports DMFUtilities
Public Class DMFPipe


    ''' <summary>
    ''' Returns Nothing unless options/dmfpipehelper under the first child of ActionXML names both
    ''' an assembly and a class. If loading or creating the instance fails, On Error Resume Next
    ''' moves on and objPipeHelper stays Nothing.
    ''' </summary>
    Private Function GetPipeHelper(ByVal oSettings As RallaVikSettings) As DMFPipeHelper
        On Error Resume Next

        Dim sAssemblyName As String, sClassName As String, objPipeHelper As DMFPipeHelper

        If oSettings.ActionXML.ChildNodes.Item(0).SelectSingleNode("options").SelectSingleNode("dmfpipehelper") Is Nothing Then
            'the user has not requested a custom helper
            Return Nothing
        Else
            'the user has requested a custom helper from which we can instantiate to handle our events

            sAssemblyName = oSettings.ActionXML.ChildNodes.Item(0).SelectSingleNode("options").SelectSingleNode("dmfpipehelper").Attributes.GetNamedItem("assembly").InnerText
            sClassName = oSettings.ActionXML.ChildNodes.Item(0).SelectSingleNode("options").SelectSingleNode("dmfpipehelper").Attributes.GetNamedItem("class").InnerText

            If sAssemblyName = "" OrElse sClassName = "" Then
                'some missing information causing us to abort trying to create an instance of the DMFPipeHelper from which handles events
                Return Nothing
            End If

            Dim mainAssembly As Reflection.Assembly = Reflection.Assembly.Load(sAssemblyName)
            objPipeHelper = mainAssembly.CreateInstance(sClassName)

            Err.Clear()

            'so far so good, now check to see if we actually inherit the DMFPipeHelper
            If objPipeHelper Is Nothing Then
                Return Nothing
            Else
                ' Any class derived from DMFPipeHelper, directly or through intermediate classes, is accepted.
                If Not objPipeHelper.GetType.IsSubclassOf(GetType(DMFPipeHelper)) Then

                    'a broken DMFPipeHelper is sent to us
                    'we could throw an error here......
                    'but for now we will return as if no DMFPipeHelper is to be used.
                    Return Nothing

                End If
            End If

            Return objPipeHelper

        End If

    End Function

    Function SingleOpenPipe(oSettings As RallaVikSettings) As RallaVikSettings
        Return SingleOpenPipe(oSettings, Nothing)
    End Function

    ''' <summary>
    ''' Steps run in this order: first hook, file dialog, second hook. A cancel check follows each
    ''' step. A hook cancels only by making ActionXML's whole OuterXml exactly "&lt;cancel /&gt;".
    ''' </summary>
    Function SingleOpenPipe(oSettings As RallaVikSettings, defaultFile As Uri) As RallaVikSettings

        On Error Resume Next

        Dim objPipeHelper As DMFPipeHelper

        'check for a custom DMFPipeHelper
        objPipeHelper = GetPipeHelper(oSettings)

        If objPipeHelper IsNot Nothing Then
            'the user has requested a custom helper which we can instantiate to handle our events
            'raise the first event and preset an ActionXML if the DMFPipeHelper sets the ActionXML
            oSettings = objPipeHelper.RedefineActionXML("BeforeSingleOpenGetLocation", oSettings)
        End If

        If oSettings.ActionXML.OuterXml = RallaVikSettings.ActionCancelled Then

            'return with no action
            Return oSettings

        End If

        ' If a helper already set open/fileinfo/location in the first hook, the dialog is skipped.
        If oSettings.ActionXML.SelectSingleNode("open").SelectSingleNode("fileinfo").SelectSingleNode("location") Is Nothing Then
            ' we set the ActionXML to a file location and set its type. That is the minimum information we want to pass back.
            ' We created this subroutine so it can be called atomically if a user wants to use his own open form
            ' if he does, he can set the location node himself in his event in the DMFPipeHelper class
            oSettings = SingleOpenGetLocation(oSettings, defaultFile)
        End If

        'check to see if we selected a file
        If oSettings.ActionXML.OuterXml = RallaVikSettings.ActionCancelled Then

            'return with no action
            Return oSettings

        End If

        ' The second hook runs only when a helper was found at the start.
        If objPipeHelper IsNot Nothing Then
            'the user has requested a custom helper which we can instantiate to handle our events
            'raise the second event and preset an ActionXML if the DMFPipeHelper sets the ActionXML

            oSettings = objPipeHelper.RedefineActionXML("BeforeSingleOpenPipeReturnDiscoveryInfo", oSettings)

        End If

        If oSettings.ActionXML.OuterXml = RallaVikSettings.ActionCancelled Then

            'return with no action
            Return oSettings

        End If

        DMFUtilities.Trace.WriteInformation(oSettings.ActionXML.OuterXml)
        Return oSettings

    End Function


    ''' <summary>
    ''' Opens the files picked in the dialog and returns oSettings unchanged. On any exception it
    ''' logs, shows an error and returns Nothing.
    ''' </summary>
    Function SingleOpenGetLocation(oSettings As RallaVikSettings, defaultFile As Uri) As RallaVikSettings

        Dim sDescription As String, sDisplayFilter As String, blnReadOnly As Boolean, sOpenOptions As String, filters As List(Of String)

        Try
            ' Retrieve DMF specified properties
            sDescription = oSettings.ActionXML.SelectSingleNode("open/options/typedescription").InnerText
            sDisplayFilter = oSettings.ActionXML.SelectSingleNode("open/options/type").InnerText
            ' Text that CBool cannot convert throws here, and the outer Catch handles it.
            blnReadOnly = CBool(oSettings.ActionXML.SelectSingleNode("open/options/checkvisible").InnerText)
            sOpenOptions = oSettings.ActionXML.SelectSingleNode("open/options/checkoption").InnerText

            ' The filter is split on "|", so "*.docx|*.xlsx" gives two entries.
            filters = New List(Of String)(sDisplayFilter.Split("|".ToCharArray))

            Dim openDLG As New OpenDialog(filters, sDescription, defaultFile)


            WindowsUtils.SetCentering(openDLG, CommonFunctions.getSettings().ParentWindowHandle)

            ' When the parent handle is not valid, the dialog is shown again, centred on this
            ' process's main window.
            Try
                openDLG.ShowDialog()

            Catch ex As Win32Exception

                'we have the wrong handle/PID for the parent window. this can happen in some rare o/s version.
                'centre on the main window of the current process instead.
                WindowsUtils.SetCentering(openDLG, System.Diagnostics.Process.GetCurrentProcess.MainWindowHandle)

                openDLG.ShowDialog()

            End Try

            'open the objects found with their current item extension
            Dim oList As Object
            ' This one worker instance is passed to every open call below.
            oList = Activator.CreateInstance(ReflectionHelper.LoadAssembly("Rallavik.DMF.dll").GetType("LorneLor.DMFFileContextMenuWorker"))
            'collect the selected file list items (multi select is allowed)
            Dim SelectedFilesListItems As New List(Of RallaVik.DMF.Types.FileListItem)
            If Not IsNothing(openDLG.SelectedListItems) Then
                For Each FileListItem As RallaVik.DMF.Types.FileListItem In openDLG.SelectedListItems
                    SelectedFilesListItems.Add(FileListItem)
                Next
            End If

            ' The Try wraps the whole loop, so one failing file stops the rest from opening.
            Try
                'will open all files asynchronously
                For Each objListItem As RallaVik.DMF.Types.FileListItem In SelectedFilesListItems
                    ' Read-only comes from the choice made in the dialog, not from checkvisible.
                    If openDLG.ReadOnly Then
                        objListItem.OpenReadOnlyAsync(oList)
                    Else
                        objListItem.OpenAsync(oList)
                    End If
                Next

            Catch ex As Exception
                Trace.WriteError(ex.ToString)
            End Try

            SelectedFilesListItems.Clear()

            SelectedFilesListItems = Nothing

            openDLG.Close()
            openDLG = Nothing

            Return oSettings

        Catch ex As Exception

            Trace.WriteError(ex)
            DMFMessageBox.ShowError()

        End Try

    End Function

End Class
