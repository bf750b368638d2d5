Imports DMFOutlookCore
Imports RallaVik.DMF.Extensibility
Imports RallaVik.DMF.Extensibility.PEF
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.WPFExtensions

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule
    Implements IDmfAddInModule

    ''' <summary>
    ''' The favourites tree the panes show; saved to the local service when Outlook shuts down.
    ''' </summary>
    Public FavsTree As RallaVik.DMF.WPFExtensions.Models.FavouriteRootVM

    ''' <summary>
    ''' The page last shown in the SharePoint folder view; cleared when Outlook shuts down.
    ''' </summary>
    Public PageTitle As String
    Public PageType As String
    Public PageControl As Object

    Private ReadOnly Property DmfOutlookAddIn_Application As Microsoft.Office.Interop.Outlook.Application Implements RallaVik.DMF.Extensibility.Email.IDmfOutlookAddIn.Application
        Get
            Return OutlookApplication
        End Get
    End Property

    Private ReadOnly Property DmfAddInModule_Application As Microsoft.Office.Interop.Outlook.Application Implements IDmfAddInModule.Application
        Get
            Return OutlookApplication
        End Get
    End Property

    Private ReadOnly Property DmfAddInModule_OutlookItems As IEnumerable(Of IOutlookItems) Implements IDmfAddInModule.OutlookItems
        Get
            Return OutlookItems
        End Get
    End Property

    Private ReadOnly Property DmfAddInModule_OutlookExplorerObj As IEnumerable(Of IOutlookExplorer) Implements IDmfAddInModule.OutlookExplorerObj
        Get
            Return OutlookExplorerObj
        End Get
    End Property

    Private ReadOnly _backstageEvents As New BackstageEvents()

    ''' <summary>Filing by rules (EmailFilingJob) saves for the current Outlook user, with the legacy save dialog.</summary>
    Private ReadOnly Property DmfAddInModule_BackstageContext As BackstageContext Implements IDmfAddInModule.BackstageContext
        Get
            Return New BackstageContext With {.CurrentUser = OutlookApplication?.Session?.CurrentUser?.Name}
        End Get
    End Property

    Private ReadOnly Property DmfAddInModule_BackstageEvents As BackstageEvents Implements IDmfAddInModule.BackstageEvents
        Get
            Return _backstageEvents
        End Get
    End Property

    ''' <summary>The personal rules engine (RulesManagerFactory) runs the user's rules in the add-in and calls no REST client.</summary>
    Private ReadOnly Property DmfAddInModule_RestClient As Object Implements IDmfAddInModule.RestClient
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly _predictions As New LocalServicePredictions()

    ''' <summary>PEF predictions, from the tracking server through the local service.</summary>
    Private ReadOnly Property DmfAddInModule_DMFService As Object Implements IDmfAddInModule.DMFService
        Get
            Return _predictions
        End Get
    End Property

    Private ReadOnly Property DmfAddInModule_ExplorerCode As clsOutlookExplorer Implements IDmfAddInModule.ExplorerCode
        Get
            Return ExplorerCode
        End Get
    End Property

    Private ReadOnly Property DmfAddInModule_EmailRulesOptions As EmailRulesOptions Implements IDmfAddInModule.EmailRulesOptions
        Get
            ' The user's rules: incoming ones when they are on, else those run on send.
            If DMFUtilities.DMFSettings.Current.EnableIncomingRules.Value Then Return EmailRulesOptions.Incoming
            If DMFUtilities.DMFSettings.Current.SaveOnSend.Value Then Return EmailRulesOptions.Outgoing
            Return EmailRulesOptions.None
        End Get
    End Property

    ''' <summary>
    ''' The automation service (AutomationService) is there from the start, for the processes that
    ''' save Outlook items through the add-in.
    ''' </summary>
    Private Sub CreateAutomationService(sender As Object, e As EventArgs) Handles Me.AddinInitialize
        _automationService = New RallaVik.DMF.Office.Extensibility.Outlook.DmfEmailAutomationServiceClass(Me)
    End Sub

    ''' <summary>
    ''' Views can be picked only for a SharePoint list, that is a filter that names its list.
    ''' </summary>
    Public Function ViewSelectCanExecute(filter As SPListFilter) As Boolean
        Return filter IsNot Nothing AndAlso (filter.ListId <> Guid.Empty OrElse Not String.IsNullOrEmpty(filter.ListUrl))
    End Function

    ''' <summary>
    ''' Reloads the SharePoint file list on the UI thread (F5, or after the folder's filter
    ''' changed); clearItems empties the list first. Without a file list nothing happens.
    ''' </summary>
    Public Async Function RefreshFilesAsync(clearItems As Boolean) As Task
        Await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync()
        Dim fileList = GetDmfFileList()
        If fileList Is Nothing Then Return
        If clearItems Then
            fileList.RefreshFiles(fileList.ItemData?.CurrentItemFilter)
        Else
            fileList.RefreshFiles()
        End If
    End Function

    ''' <summary>
    ''' Saves the given items of one store to the library or folder at saveLocationUrl, as another
    ''' process asks through the automation service. Returns at once; tcs gets the upload result,
    ''' False when the items cannot be found or are too many, or the exception.
    ''' </summary>
    Public Async Sub SaveOutlookItemsAsync(saveLocationUrl As String, storeId As String, itemEntryIds() As String, Optional showUploadDialog As Boolean = True, Optional tcs As IRemoteTaskCompletionSource = Nothing) Implements RallaVik.DMF.Extensibility.Email.IDmfOutlookAddIn.SaveOutlookItemsAsync
        Try
            Dim items = GetOutlookItemsFromIds(storeId, itemEntryIds)
            If Not items.Item1 Then
                tcs?.SetResult(False)
                Return
            End If

            Dim location = SPLocation.FromPath(saveLocationUrl, False)
            Dim uploader As New EmailListFileUploader(location.Path, location.ListTitle, location.ListTitle, location.GetServer())
            uploader.args = items.Item2

            Dim result = Await ExplorerCode.SaveEmailObjectsAsync(uploader, Me.GetClsOutlookExplorer(), OutlookApplication.Session.CurrentUser.Name,
                                                                 False, EmailRulesOptions.None, showUploadDialog)
            tcs?.SetResult(result)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            tcs?.SetException({ex})
        End Try
    End Sub

End Class
End Namespace
