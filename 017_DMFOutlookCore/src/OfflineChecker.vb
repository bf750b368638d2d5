Imports System.Threading

''' <summary>
''' Finds the mails left offline (marked "[RallaVik State=Offline]" in the subject or by the user property
''' "RallaVik State" = "Offline" while Outlook was offline) in the favourites folders beside the Inbox, and uploads
''' each such folder's mails to its SharePoint location once Outlook is online.
''' </summary>
Public Class OfflineChecker

    Private Const OfflineTag As String = "[RallaVik State=Offline]"
    Private ReadOnly explorerCode As clsOutlookExplorer
    Private ReadOnly outlookApplication As Object
    Private ReadOnly inboxFolder As Object
    Private ReadOnly userName As String

    Public Sub New(explorerCode As clsOutlookExplorer, outlookApplication As Object, inboxFolder As Object, userName As String)
        Me.explorerCode = explorerCode
        Me.outlookApplication = outlookApplication
        Me.inboxFolder = inboxFolder
        Me.userName = userName
    End Sub

    ''' <summary>Checks on a background thread, or on this one when threaded is False.</summary>
    Public Sub synchronizeThreaded(threaded As Boolean)
        If threaded Then
            Dim checkThread As New Thread(Sub() synchronizeAsync().Wait())
            checkThread.IsBackground = True
            checkThread.Start()
        Else
            synchronizeAsync().Wait()
        End If
    End Sub

    ''' <summary>Uploads the offline mails of every favourites folder that holds any; returns how many folders were uploaded.</summary>
    Public Async Function synchronizeAsync() As Task(Of Integer)
        Dim uploaded As Integer = 0
        Try
            If CBool(inboxFolder.Session.Offline) Then Return 0
            Dim root As Object = FavoritesSynchronizer.GetFavoritesOutlookFolder(outlookApplication)
            If root Is Nothing Then Return 0
            For Each folder As Object In FoldersBelow(root)
                If HasOfflineItems(folder) Then
                    Await explorerCode.SaveFromOffline_DMFPipeAsync(folder, userName, New RallaVik.DMF.WPFExtensions.OutlookItems,
                                                                    New RallaVik.DMF.WPFExtensions.Outlook.ClsOutlookExplorerExtension)
                    uploaded += 1
                End If
            Next
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("OfflineChecker - " & ex.ToString)
        End Try
        Return uploaded
    End Function

    Private Shared Iterator Function FoldersBelow(folder As Object) As IEnumerable(Of Object)
        For Each child As Object In folder.Folders
            Yield child
            For Each below As Object In FoldersBelow(child)
                Yield below
            Next
        Next
    End Function

    Private Shared Function HasOfflineItems(folder As Object) As Boolean
        For Each item As Object In folder.Items
            Try
                Dim state As Object = item.UserProperties.Find("RallaVik State")
                If (state IsNot Nothing AndAlso CStr(state.Value) = "Offline") OrElse CStr(item.Subject).Contains(OfflineTag) Then Return True
            Catch ex As Exception
                DMFUtilities.Trace.WriteWarning(ex.ToString)
            End Try
        Next
        Return False
    End Function

End Class
