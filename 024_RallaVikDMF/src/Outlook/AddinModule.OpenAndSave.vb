' Ribbon and context-menu handlers in the Outlook add-in module open stored emails, insert
' attachments or links into a mail, save attachments, save selected messages to SharePoint and
' navigate to a message's save location. The paths that depend on settings first call
' EnsureSettingsInitialized on the shared oSettings field, stop with a trace entry if it fails,
' then prepare open or save options before handing the work to clsOutlook. The Async Sub click
' handlers set up a synchronization context before their first Await. Failures are traced, and
' some paths also show a message box.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports DMFOutlookCore
Imports RallaVik.DMF.Extensibility.Common
Imports RallaVik.DMF.Extensibility.Email
Imports RallaVik.DMF.Outlook.Rules
Imports RallaVik.DMF.OutlookShared
Imports RallaVik.DMF.OutlookShared.Options
Imports RallaVik.DMF.WPFExtensions
Imports RallaVik.SharePoint.Types
Imports RallaVik.DMF.ServiceTypes
Imports Microsoft.VisualStudio.Threading
Imports RallaVik.DMF.OutlookShared.DmfAddInModuleExtensions
Imports RallaVik.DMF.OutlookShared.Controls

Namespace Outlook
Partial Public Class AddinModule
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "PRIVATE PROPERTIES"

    ''' <summary>
    ''' Shows a modal dialog limited to msg and eml files, then opens every selected item, starting
    ''' all opens before awaiting them together; any exception is traced and a generic error box is
    ''' shown.
    ''' </summary>
    Private Async Function OpenFileAsync() As Task

        Try
            Dim validExtensions As New Global.System.Collections.Generic.List(Of String) From {"msg", "eml"}
            Dim selectItemsScreen As New WPFExtensions.Windows.OpenDialog(validExtensions, DMFUtilities.DMFLanguageCentre.P159_Email)

            selectItemsScreen.ShowDialog()

            ' If the dialog returns no selection, SelectedListItems is Nothing or empty and
            ' nothing is opened.
            If selectItemsScreen.SelectedListItems IsNot Nothing AndAlso selectItemsScreen.SelectedListItems.Count > 0 Then
                Dim tasks As New List(Of Task)
                For Each itm In selectItemsScreen.SelectedListItems
                    ' ReadOnly is a single dialog setting read on each pass, so all selected items
                    ' open in the same mode.
                    If selectItemsScreen.ReadOnly Then
                        tasks.Add(itm.OpenReadOnlyAsync)
                    Else
                        tasks.Add(itm.OpenAsync)
                    End If
                Next
                'Await all tasks to avoid treating as fire-and-forget
                Await Task.WhenAll(tasks.ToArray)
            End If

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
            DMFUtilities.DMFMessageBox.ShowError()
        End Try

    End Function


    ''' <summary>
    ''' Gets the mail through MessageHelper, then clsOutlook adds attachments, or links when
    ''' isInsertLink is True; failures are only traced, with no message box.
    ''' </summary>
    Public Async Function InsertAttachmentOrLink(control As Microsoft.Office.Core.IRibbonControl, isInlineResponse As Boolean, isInsertLink As Boolean) As Task
        Try
            'Get the email
            '-------------
            Dim mailItem = MessageHelper.GetMailItem(CurrentInstance.HostApplication, isInlineResponse, False, Nothing)
            '-------------


            If Not EnsureSettingsInitialized(oSettings) Then
                DMFUtilities.Trace.WriteError("Could not initialize settings")
                Exit Function
            End If

            ' This runs only after initialization succeeded, because it works on oSettings.
            oSettings.InitialiseStandardMultiOpenOptions()


            ' The settings returned by the add call replace oSettings, so changes made there carry
            ' over to later calls.
            Dim oOutlook1 As New clsOutlook()

            ' Attach the email or link to our chosen location
            ' -------------------------------------------------
            oSettings = Await oOutlook1.AddAttachmentsOrLinksToSingleEmail(oSettings, mailItem, isInlineResponse, isInsertLink)

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves attachments from the active inspector's current item; if that access fails, the
    ''' exception is caught and only traced.
    ''' </summary>
    Public Async Function SaveAttachmentsAsync() As Task

        Try

            If Not EnsureSettingsInitialized(oSettings) Then
                DMFUtilities.Trace.WriteError("Could not initialize settings")
                Exit Function
            End If

            oSettings.InitialiseStandardMultiSaveOptions()

            '-------------------------------------------------------
            Dim message = CurrentInstance.HostApplication.ActiveInspector.CurrentItem
            Dim oOutlook1 As New clsOutlook()
            Await oOutlook1.SaveAttachmentsAsync(oSettings, message)
            '-------------------------------------------------------

        Catch ex As Exception
            DMFUtilities.Trace.WriteError(ex)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Passes the selected Outlook items and the explorer wrapper to MessageHelper, which decides
    ''' how to save them.
    ''' </summary>
    Private Async Function SaveMessageToSharepointAsync(control As AddinExpress.MSO.IRibbonControl) As Task
        Try

            ' Check preference and then set 
            Await MessageHelper.SaveSelectedAsync(CurrentInstance.HostApplication, control, Nothing, GetOutlookItems(), GetClsOutlookExplorer())

        Catch ex As System.Exception
            ' The exact message text "Unknown Type." selects the informational path for
            ' unsupported items. Any other text, including a reworded one, falls to the generic
            ' error box.
            If ex.Message = "Unknown Type." Then
                DMFUtilities.DMFMessageBox.ShowInformation(DMFUtilities.DMFLanguageCentre._SaveInvalidType)
                DMFUtilities.Trace.WriteError(ex)
            Else
                DMFUtilities.Trace.WriteError(ex)
                DMFUtilities.DMFMessageBox.ShowError()
            End If

        End Try

    End Function

    ''' <summary>
    ''' One handler serves both context-menu save buttons.
    ''' </summary>
    Private Async Sub btnContextMenuSaveToSharePoint_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles btnContextMenuSaveToSharePoint.OnClick, btnContextMenuSaveToSharePointMailItem.OnClick
        WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext()
        Await SaveMessageToSharepointAsync(control)
    End Sub

    Private Async Sub btnContextMenuOpenMessageLocation_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles btnContextMenuOpenMessageLocation.OnClick
        WPFExtensions.DMFApplication.Current.EnsureSynchronizationContext()

        Dim selection As Microsoft.Office.Interop.Outlook.Selection
        Dim psst As String
        Try
            'Open the SharePoint Explore on the required SharePoint library
            '--------------------------------------------------------------
            selection = DirectCast(control?.Context, Microsoft.Office.Interop.Outlook.Selection)

            ' The inner Try makes sure the selection COM object is released in Finally, whether
            ' the URL lookup and navigation succeed or throw.
            Try
                psst = Me.GetSaveLocationUrlFromSelection(selection)

                ' Navigation happens only when the selection yields a non-blank location URL.
                If Not String.IsNullOrWhiteSpace(psst) Then
                    Await Me.NavigateToMessageSaveLocationAsync(psst)
                End If
                '--------------------------------------------------------------

            Catch ex As Exception
                DMFUtilities.Trace.WriteError(ex)

            Finally
                ' Release object
                Marshal.ReleaseComObject(selection)

            End Try

        Catch ex As Exception
            ' Catches failures from the cast and from the release in Finally, which sit outside
            ' the inner handler.
            DMFUtilities.Trace.WriteError(ex)

        End Try

    End Sub

End Class
End Namespace
