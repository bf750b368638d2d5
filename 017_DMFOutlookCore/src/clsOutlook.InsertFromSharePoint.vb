Imports RallaVik.DMF.WPFExtensions.Utilities

Partial Public Class clsOutlook

    ''' <summary>
    ''' Insert attachment / link from SharePoint into the mail being written: the files picked in the InsertDialog are
    ''' downloaded and attached, or put in as links. (The fuller insert of clsOutlook.6/.7 - versions, UDN links, the
    ''' Word editor - is out of the build.)
    ''' </summary>
    Public Async Function AddAttachmentsOrLinksToSingleEmail(oSettings As LorneLor.RallaVikSettings, oThisEmail As Object, isInlineResponse As Boolean, isInsertLink As Boolean) As Task(Of LorneLor.RallaVikSettings)
        Try
            Dim dlg As New RallaVik.DMF.WPFExtensions.Windows.InsertDialog(isInsertLink)
            dlg.ShowDialog()
            If dlg.SelectedListItems Is Nothing OrElse dlg.SelectedListItems.Count = 0 Then Return oSettings
            Await SendUtils.SendItemsAsync(Nothing, dlg.SelectedListItems, If(dlg.AsLink, SendUtils.SendType.Link, SendUtils.SendType.Attachment), False, CType(oThisEmail, Microsoft.Office.Interop.Outlook.MailItem))
        Catch ex As Exception
            DMFUtilities.Trace.WriteError("Error inserting attachment. " & ex.ToString)
        End Try
        Return oSettings
    End Function

End Class
