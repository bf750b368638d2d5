' Handles Outlook ribbon clicks for three jobs: saving attachments of the open message, running
' incoming or outgoing filing rules over the current explorer selection, and opening the settings
' window. Each click handler first ensures a synchronization context, then awaits a private helper
' and traces any exception. For filing rules, the selection is copied into a list before its COM
' objects are released. In the settings flow, changes are saved and the add-in refreshed only when
' the window was accepted or was opened to add a server.
Option Strict Off

Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports AddinExpress.OL
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports DMFUtilities
Imports RallaVik.DMF.OutlookShared
Imports System.Linq
Imports System.Windows
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.SharePoint.Types
Imports System.Runtime.CompilerServices

Imports UCOM = RallaVik.DMF.Outlook.Marshal
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Outlook
Partial Public Class AddinModule
    Inherits ADXAddinModule
    Implements IDmfOutlookAddIn

#Region "Ribbon Event Handlers"

    ''' <summary>
    ''' Nothing awaits an Async Sub, so this Try block is the only place a failure from the awaited
    ''' save is caught; here it is traced and an error box is shown.
    ''' </summary>
    Private Async Sub DmfSaveOpenMessageAttachments_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfSaveOpenMessageAttachments.OnClick
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await Me.SaveAttachmentsAsync()
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves three ribbon buttons. Passing True selects incoming rules, and failures
    ''' are only traced, with no message box.
    ''' </summary>
    Private Async Sub OERallaVikTabRunReceivedRules_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabRunReceivedRules.OnClick, btnRunReceivedRules.OnClick, OERunReceivedRules.OnClick
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await Me.RunFilingRulesAsync(True)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the incoming handler for the same three kinds of button, passing False so the
    ''' outgoing rules run.
    ''' </summary>
    Private Async Sub OERallaVikTabRunSentRules_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabRunSentRules.OnClick, btnRunSentRules.OnClick, OERunSentRules.OnClick
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await Me.RunFilingRulesAsync(False)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub


#End Region

#Region "Ribbon Methods"

    Private Async Function RunFilingRulesAsync(ByVal runIncomingRules As Boolean) As Task
        DMFApplication.Current.EnsureSynchronizationContext()

        Dim ribbonExplorer = Me.OutlookApplication.ActiveExplorer

        Dim ribbonSelection = ribbonExplorer.Selection
        ' Copies the selection into a List first, so the items remain usable after the Selection
        ' collection itself is released on the next line.
        Dim items = ribbonSelection.OfType(Of Object)().ToList()
        UCOM.ReleaseComObject(ribbonSelection)

        Try
            ' The job gets the copied items and the providers from RulesProvider.All. Whether
            ' incoming or outgoing rules run depends only on which Run method is awaited below.
            Dim filingJob = New EmailFilingJob(Me, items, RulesProvider.All, True)

            If runIncomingRules Then
                Trace.WriteError("Run filing rules invoked. Running incoming filing rules.")
                Await filingJob.RunIncomingRulesAsync
            Else
                Trace.WriteError("Run filing rules invoked. Running outgoing filing rules.")
                Await filingJob.RunOutgoingRulesAsync
            End If
        Catch ex As Exception
            Trace.WriteError(ex)
        Finally
            UCOM.ReleaseComObject(ribbonExplorer)
        End Try
    End Function

    ''' <summary>
    ''' Saves an MSG version of the active inspector mail item
    ''' </summary>
    Private Async Function SaveAsMailItemAsync(ByVal isInlineResponse As Boolean) As Task
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await MessageHelper.SaveAsync(ADXAddinModule.CurrentInstance.HostApplication, False, isInlineResponse, Me.GetOutlookItems(), Me.GetClsOutlookExplorer())
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        End Try
    End Function

#End Region

#Region "Ribbon Callbacks"

    Private Async Sub OERallaVikTabOptions_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles OERallaVikTabOptions.OnClick
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await Me.OpenSettingsWindowAsync(False)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' When addNewServer is True, the window is shown minimized and hidden at once. This creates it
    ''' without displaying it, before the Servers tab is selected and server discovery opens.
    ''' </summary>
    Private Async Function OpenSettingsWindowAsync(ByVal addNewServer As Boolean) As Task
        Dim settingsWindow As SettingsWindow = New SettingsWindow(addNewServer)

        If addNewServer Then
            settingsWindow.WindowState = System.Windows.WindowState.Minimized
            settingsWindow.Show()
            settingsWindow.Hide()
            settingsWindow.tabServers.IsSelected = True
            settingsWindow.ShowServerDiscoveryDialog(True)
        Else
            'Open dialog
            settingsWindow.ShowDialog()
        End If
        ' Outside the add-server flow, saving needs DialogResult to be True. For example, Cancel
        ' sets it to False and closing it leaves it Nothing, and both cases return here without
        ' saving.
        If Not settingsWindow.AddServerOnInit Then
            If IsNothing(settingsWindow.DialogResult) OrElse Not System.Convert.ToBoolean(settingsWindow.DialogResult) Then Return
        End If
        Try
            ' Changes are saved before the refresh, so the refresh reads the window after its
            ' changes have been persisted.
            Await settingsWindow.SaveSettingsChangesAsync()
            Await Me.RefreshAfterClosingSettingsWindowAsync(settingsWindow)
        Catch ex As Exception
            Trace.WriteError("Error saving Options changes In Outlook" + ex.ToString)
            DMFMessageBox.ShowError()
        Finally
            ' The Finally block runs even when saving fails, so a window left open by the
            ' add-server flow still gets closed.
            If IsNothing(settingsWindow.DialogResult) Then
                If settingsWindow.AddServerOnInit Then
                    'Use Close() instead of Me.DialogResult = True so return of ShowDialog is always True 
                    settingsWindow.Close()
                End If
            End If
        End Try
    End Function

#End Region

End Class
End Namespace
