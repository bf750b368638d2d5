' Handles the add-in's paste and refresh shortcuts, the outgoing-mail send event, and two
' navigation helpers. The paste shortcut sends clipboard text to whichever DMF text box has
' keyboard focus; otherwise it pastes internally copied items into the file list. Refresh reloads
' the file list on the main thread. On send, an optional save step runs synchronously and can
' cancel Outlook's send. The remaining helpers move the search panel, tree view and Outlook
' explorer to a chosen location. The shortcut and send handlers log exceptions instead of
' rethrowing them.
#If OF2016 =False Then
Imports System.Threading
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports RallaVik.DMF.FileOperations
Imports RallaVik.DMF.DocManagerSP
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.OutlookCore
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.DMF.WPFExtensions.SearchMask
Imports RallaVik.DMF.WPFExtensions.ServiceTypes
Imports RallaVik.DMF.WPFExtensions.ListView
Imports RallaVik.DMF.WPFExtensions.TreeView
Imports RallaVik.SharePoint.Types
Imports DMFUtilities
Imports System.Threading.Tasks
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Outlook
Imports Microsoft.Office.Interop
Imports RallaVik.DMF.Outlook.Rules.Enums
#End If

Namespace Outlook
Partial Public Class AddinModule
        Inherits AddinExpress.MSO.ADXAddinModule
        Implements Microsoft.Office.Core.IRibbonExtensibility
#Region "DMF 7.0 Implementation"


    Private Async Sub PasteShortcut_Action(sender As Object) Handles PasteShortcut.Action
        Try
            Dim fullList = GetDmfFileList()
            ' The breadcrumb path box is checked before the in-place search box. Text only reaches
            ' an item paste when neither of them has focus.
            If fullList.BreadcrumbGrid?.IsKeyboardFocusWithin Then
                If System.Windows.Clipboard.ContainsText(System.Windows.TextDataFormat.Text) Then
                    fullList.BreadcrumbControl.PathTextBox.Text = System.Windows.Clipboard.GetText(System.Windows.TextDataFormat.Text)
                End If
            ElseIf fullList.InPlaceSearchControl?.IsKeyboardFocusWithin Then
                If System.Windows.Clipboard.ContainsText(System.Windows.TextDataFormat.Text) Then
                    fullList.InPlaceSearchControl.InputTextBox.Text = System.Windows.Clipboard.GetText(System.Windows.TextDataFormat.Text)
                End If
            ElseIf TypeOf fullList.ItemData?.CurrentItemFilter Is SearchFilter Then

            Else
                ' Items are pasted only when the internal clipboard holds copied items and the
                ' list is not showing a search filter. The search-filter branch above does
                ' nothing.
                If InternalClipboard.CopyItems Is Nothing Then Return
                Await fullList.PasteAsync()
            End If
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

    Private Async Sub RefreshShortCut_Action(sender As Object) Handles RefreshShortCut.Action
        Try
            ' RefreshFilesAsync is started on the main thread, because the shortcut's Action event
            ' may not arrive on it.
            Await DMFApplication.JoinableTaskFactory.SwitchToMainThreadAsync()
            Await RefreshFilesAsync(False)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

    Public Async Function HandleSearchCurrentSiteAsync() As Task
        Try
            Dim tv = GetDmfTreeView()
            If tv Is Nothing Then
                Trace.WriteError("Could not handle Search Current Site. TreeView is Nothing.")
                Return
            End If
            ' Item1 of the returned pair becomes the search location, and Item2.Name becomes its
            ' display name.
            Dim selectedMask = tv.TryGetSelectedItemSearchMask()
            Dim currentForm = OutlookPane.GetCurrentForm()
            Dim paneForm = TryCast(currentForm, OutlookPane)
            Dim outlookTabs = paneForm?.DMFOutlookTabs
            If outlookTabs IsNot Nothing Then
                ' Search mode is turned off only when the current form is an OutlookPane that has
                ' tabs.
                outlookTabs.SetSearchMode(False)
            End If
            Await GetSearchPanel().SetSearchLocationAsync(selectedMask.Item2.Name, selectedMask.Item1)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Function

    Private Sub AdxOutlookEvents_ItemSend(sender As Object, e As ADXOlItemSendEventArgs) Handles adxOutlookEvents.ItemSend
        Try
            ' Done before the save runs so its continuations have a synchronization
            ' context to resume on.
            DmfApplication.Current.EnsureSynchronizationContext()

            If DMFSettings.Current.SaveOnSendNoRules.Value Then
                Dim mySendAndSave =
                        New SendAndSave(AddinExpress.MSO.ADXAddinModule.CurrentInstance.HostApplication, Me.GetOutlookItems, Me.GetClsOutlookExplorer, e.Item)
                ' Run blocks until the async save finishes. ItemSend is a synchronous event, so
                ' e.Cancel must be decided before this handler returns.
                Dim saveThenSend As Boolean = DMFApplication.JoinableTaskFactory.Run(Function() mySendAndSave.OutlookApplication_ItemSendAsync(e.Item))
                ' A True result cancels Outlook's own send of this item.
                If saveThenSend Then e.Cancel = True
            End If
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

    ' Finishes the process of opening / displaying a saved mail item that's been sent to Outlook by Internal Send
    Private Async Function NavigateToMessageSaveLocationAsync(ByVal saveLocationUrl As String) As Threading.Tasks.Task

        Dim dmfTreeView = GetDmfTreeView()
        dmfTreeView.IsFileListFromOutlookVisible = True

        SetMode(TreeMode.FileSystem)
        ' The URL is trimmed before navigation. The tree has already been switched to file-system
        ' mode so that this URL is resolved in that mode.
        Await dmfTreeView.NavigateToUrlAsync(saveLocationUrl.Trim(), False, False, True, False)

        Dim currentExplorer = OutlookApplication?.ActiveExplorer
        If Not IsNothing(currentExplorer) Then
            ' The Outlook folder changes only when an active explorer exists.
            currentExplorer.CurrentFolder = GetDMFSharePointOutlookFolder()
        End If
    End Function

#End Region

End Class
End Namespace
