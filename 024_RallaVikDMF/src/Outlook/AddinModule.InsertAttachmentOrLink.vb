' Ribbon click handlers that insert a file into mail, either as an attachment or as a link, and
' that save a mail item. Each handler first calls EnsureSynchronizationContext and then awaits a
' shared routine. Two flags are passed: whether the item is an inline response, which the message
' tab buttons set, and whether a link is inserted instead of the file. Any exception is written to
' the trace. Insert failures also show an error box, while save-as failures are only traced.
Imports AddinExpress.MSO

Imports RallaVik.DMF.WPFExtensions
Imports DMFUtilities

Namespace Outlook
Partial Public Class AddinModule
    Inherits ADXAddinModule

#Region "File"
    ''' <summary>
    ''' The mail item buttons pass False as the inline-response flag. The last argument picks
    ''' attachment (False) or link (True).
    ''' </summary>
    Private Async Sub dmfMailItemInsertAttachment_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailItemInsertAttachment.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Await Me.InsertDMFAttachmentOrLink(control, False, False)
    End Sub

    Private Async Sub dmfMailItemInsertLinkToFile_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailItemInsertLinkToFile.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Await Me.InsertDMFAttachmentOrLink(control, False, True)
    End Sub

    ''' <summary>
    ''' The message tab variants pass True as the inline-response flag, with the same
    ''' attachment/link choice.
    ''' </summary>
    Private Async Sub dmfMessageTabInsertAttachment_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMessageTabInsertAttachment.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Await Me.InsertDMFAttachmentOrLink(control, True, False)
    End Sub

    Private Async Sub dmfMessageTabInsertLinkToFile_Click(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMessageTabInsertLinkToFile.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Await Me.InsertDMFAttachmentOrLink(control, True, True)
    End Sub

    ''' <summary>
    ''' These two handlers call InsertAttachmentOrLink directly and catch errors themselves,
    ''' repeating what InsertDMFAttachmentOrLink does.
    ''' </summary>
    Private Async Sub dmfMailInsertAttachment_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailInsertAttachment.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Try
            Await Me.InsertAttachmentOrLink(control, False, False)
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        End Try
    End Sub

    Private Async Sub dmfMailInsertLinkToFile_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailInsertLinkToFile.OnClick
        DMFApplication.Current.EnsureSynchronizationContext()
        Try
            Await Me.InsertAttachmentOrLink(control, False, True)
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        End Try
    End Sub

    ''' <summary>
    ''' Catches every exception from the insert because the calling handlers are Async Sub, and an
    ''' exception escaping an Async Sub cannot be caught by its caller.
    ''' </summary>
    Private Async Function InsertDMFAttachmentOrLink(ByVal control As IRibbonControl, ByVal isInlineResponse As Boolean, ByVal isInsertLink As Boolean) As Task
        Try
            Await Me.InsertAttachmentOrLink(control, isInlineResponse, isInsertLink)
        Catch ex As Exception
            Trace.WriteError(ex)
            DMFMessageBox.ShowError()
        End Try
    End Function

    ''' <summary>
    ''' The flag mirrors the insert handlers: False from the mail item button, True from the message
    ''' tab.
    ''' </summary>
    Private Async Sub DmfMailItemSaveAs_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMailItemSaveAs.OnClick
        Try
            ' This call sits inside the Try, unlike in the insert handlers, so a failure here is
            ' traced rather than escaping the Async Sub.
            DMFApplication.Current.EnsureSynchronizationContext()
            Await Me.SaveAsMailItemAsync(False)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try

    End Sub

    Private Async Sub DmfMessageTabSaveAs_OnClick(ByVal sender As Object, ByVal control As IRibbonControl, ByVal pressed As Boolean) Handles dmfMessageTabSaveAs.OnClick
        Try
            DMFApplication.Current.EnsureSynchronizationContext()
            Await Me.SaveAsMailItemAsync(True)
        Catch ex As Exception
            Trace.WriteError(ex)
        End Try
    End Sub

#End Region ' Event Handlers

End Class
End Namespace
