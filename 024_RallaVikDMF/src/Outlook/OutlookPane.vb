Imports System.Windows
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.Types
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.Models

Namespace Outlook
''' <summary>
''' The navigation pane Add-in Express shows in the Outlook explorer (FormClassName
''' "RallaVik.DMF.Outlook.OutlookPane", set up in DMFOutlookFormsManager_OnInitialize). It hosts
''' the WPF OutlookTabs: the tree, favourites, recent items, search and the drop zone.
''' </summary>
Public Class OutlookPane
    Inherits AddinExpress.OL.ADXOlForm

    Private ReadOnly PaneHost As System.Windows.Forms.Integration.ElementHost

    Public Sub New()
        DMFOutlookTabs = New OutlookTabs()
        PaneHost = New System.Windows.Forms.Integration.ElementHost() With {
            .Dock = System.Windows.Forms.DockStyle.Fill,
            .Child = DMFOutlookTabs
        }
        Me.Controls.Add(PaneHost)
        Me.Text = "SharePoint"
    End Sub

    Public ReadOnly Property DMFOutlookTabs As OutlookTabs

    ''' <summary>
    ''' "Move to" on a tree item: the user picks the destination, then the items selected in the
    ''' SharePoint file list are moved there. Nothing moves when the user cancels or nothing is
    ''' selected.
    ''' </summary>
    Public Async Function MoveToExecuted(sender As Object, e As RoutedEventArgs) As Task
        Try
            Dim items = RallaVik.DMF.Outlook.AddinModule.Current.GetDmfFileList()?.SelectedItems
            If items Is Nothing OrElse items.Count = 0 Then Return

            Dim source = TryCast(e.OriginalSource, TreeItemVM)
            Dim dlg = New Dialogs.SelectLocation(If(source?.Path, String.Empty))
            dlg.ShowDialog()
            If dlg.SelectedLocation Is Nothing Then Return

            Await DMFOutlookTabs.DMFTreeView.MoveFilesAsync(dlg.SelectedLocation, items.ToList(), FileCopyMover.MoveModeEnum.move)
        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        End Try
    End Function

    ''' <summary>
    ''' The file list reports a location that no longer exists: the pane goes back to browsing.
    ''' </summary>
    Public Sub HandleInvalidLocation(sender As Object, e As RoutedEventArgs)
        DMFUtilities.Trace.WriteWarning($"Invalid location: {e.OriginalSource}")
        DMFOutlookTabs.SetMode(WPFExtensions.Windows.ViewMode.OutlookExplorerMode, Nothing, False)
    End Sub

End Class
End Namespace
