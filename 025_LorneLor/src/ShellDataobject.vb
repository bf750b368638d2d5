' A DataObject for dragging items out to the shell that holds back its background work until the
' drop target actually asks for the data. When GetData is asked for FileDrop or "Shell IDList
' Array", outside the shell drag loop and before the work has finished, it starts the worker with
' the stored server, web, folder, file and file list. It then pumps messages until the completion
' handler sets downloaded. After that, shell ID list requests are answered from sFileList, with
' repeated file names given a numbered suffix. All other requests go to the base class.
Imports System.ComponentModel
Imports System.Web.Services.Protocols
Imports System.Collections.Specialized
Imports RallaVik.DMF
Imports DMFUtilities


Public Class ShellDataObject
    Inherits DataObject

    ''' <summary>
    ''' downloaded and blnCancelled are set only by the completion handler and never reset, so once
    ''' the worker completes, later GetData calls skip starting it again.
    ''' </summary>
    Dim sLocalFile As String, sTempPath As String, downloaded As Boolean = False
    Private WithEvents bgProcess As New BackgroundWorker
    Dim sServer As String, sWeb As String, sFolder As String, sFile As String
    Dim sFileList As StringCollection
    Dim blnCancelled As Boolean = False

    Public Overrides Function GetDataPresent(ByVal format As Type) As Boolean
        ' if getting Shell IDList arrays, return true else call MyBase

        If format.Name.ToString = "Shell IDList Array" Then
            Return True
        Else
            Return MyBase.GetDataPresent(format)
        End If
    End Function

    ''' <summary>
    ''' The shell ID list format is always reported as present, so a drop target asks for it even
    ''' though the data is built only inside GetData.
    ''' </summary>
    Public Overrides Function GetDataPresent(ByVal format As String) As Boolean
        ' if getting Shell IDList arrays, return true else call MyBase
        If format = "Shell IDList Array" Then
            Return True
        Else
            Return MyBase.GetDataPresent(format)
        End If
    End Function

    ''' <summary>
    ''' The constructor only stores its arguments; nothing runs until GetData is called.
    ''' </summary>
    Public Sub New(ByVal dgfilepath As String, ByVal localfilename As String, ByVal sServerName As String, ByVal sSiteURL As String, ByVal sFolderURL As String, ByVal sFileURL As String, ByVal sFiles As StringCollection)
        sLocalFile = localfilename
        sServer = sServerName
        sWeb = sSiteURL
        sFolder = sFolderURL
        sFile = sFileURL
        sFileList = sFiles
        sTempPath = dgfilepath
    End Sub

    Public Overrides Function GetFileDropList() As StringCollection
        Return MyBase.GetFileDropList
    End Function

    Public Overrides Function GetData(ByVal format As String) As Object

        Try

            ' While the shell reports it is still inside the drag loop, no work starts, so the
            ' wait happens at the drop and not during every drag-over query.
            If format = DataFormats.FileDrop AndAlso InDragLoop() = False AndAlso downloaded = False Then

                bgProcess.RunWorkerAsync(New Object() {sServer, sWeb, sFolder, sFile, sLocalFile, sFileList})
                Dim sTimer As DateTime = Now
                ' BackgroundWorker raises RunWorkerCompleted on the thread that started it, so
                ' DoEvents must keep pumping messages here; without it the handler that sets
                ' downloaded could never run and this loop would not end.
                Do While downloaded = False
                    Application.DoEvents()
                Loop

                ' A cancelled run hands the drop target Nothing.
                If blnCancelled = True Then
                    Return Nothing
                End If

            ElseIf format = "Shell IDList Array" AndAlso InDragLoop() = False AndAlso downloaded = False Then

                bgProcess.RunWorkerAsync(New Object() {sServer, sWeb, sFolder, sFile, sLocalFile, sFileList})
                Dim sTimer As DateTime = Now
                Do While downloaded = False
                    Application.DoEvents()
                Loop

                If blnCancelled = True Then
                    Return Nothing
                End If

            End If

            ' Each name is compared with the earlier names, and a repeat gets its count added as a
            ' suffix. For example, "a/x.doc", "b/x.doc" and "c/x.doc" become "a/x.doc", "b/x
            ' (1).doc" and "c/x (2).doc".
            If format = "Shell IDList Array" AndAlso downloaded Then

                Dim rtnList As New List(Of String)
                Dim fileNameCount As New List(Of String)
                For Each dlFile As String In sFileList

                    ' iterate through our list of documents to download create a version of the dest filename that can be shown as a file drop
                    Dim fileCount As Integer = fileNameCount.FindAll(New PredicateWrapper(Of String, String)(System.IO.Path.GetFileName(dlFile), AddressOf FindFile)).Count
                    fileNameCount.Add(System.IO.Path.GetFileName(dlFile))
                    If fileCount > 0 Then
                        ' if file already exisits in the sfiles list then add the count of how many such files to the end of the 
                        ' filename so when this file is written to disk it will not overwrite the original doc
                        rtnList.Add(dlFile.Substring(0, dlFile.LastIndexOf("/") + 1) & System.IO.Path.GetFileNameWithoutExtension(dlFile) & " (" & fileCount.ToString & ")" & System.IO.Path.GetExtension(dlFile))
                    Else
                        rtnList.Add(dlFile)
                    End If

                Next

                Return clsDragDropUtilities.FileListToShellIDListArray(rtnList)

            Else

                Return MyBase.GetData(format)

            End If

        Catch ex As Exception

            ' Any failure is logged and the function returns Nothing.
            Trace.WriteError("Drag and Drop operation" & Environment.NewLine & "GetData failed." & Environment.NewLine & ex.ToString)

        End Try

    End Function

    Private Function InDragLoop() As Boolean
        ' Reads the "InShellDragLoop" value through GetData itself; that format matches neither
        ' special case, so it goes to the base class. If the value is absent, CInt of Nothing is
        ' 0, which counts as not in the loop.
        Return CInt(GetData("InShellDragLoop")) <> 0
    End Function

    Private Sub bgProcess_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgProcess.ProgressChanged

    End Sub

    Private Function FindFile(ByVal item As String, ByVal filename As String)
        Return String.Equals(item, filename)
    End Function

    Private Sub bgProcess_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgProcess.RunWorkerCompleted
        downloaded = True
        ' The worker's Result must convert to Boolean; False or Nothing marks the operation as
        ' cancelled.
        blnCancelled = Not CBool(e.Result)
    End Sub

End Class
