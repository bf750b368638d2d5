Partial Public Class clsOutlookExplorer

    ''' <summary>
    ''' Upload offline e-mails (ribbon): the mails left offline in the favourites folders beside the Inbox are uploaded
    ''' (OfflineChecker). The folder-picking dialog of clsOutlookExplorer.5.vb is out of the build.
    ''' </summary>
    Public Async Function OfflineUploadAsync(oInboxFolder As Object, sCurrentUser As String, bDisplayMessages As Boolean, outlookItems As RallaVik.DMF.Extensibility.PEF.IOutlookItems, outlookMefExplorer As RallaVik.DMF.Extensibility.IOutlookExplorer) As Task
        Dim uploaded As Integer = Await New OfflineChecker(Me, oInboxFolder.Application, oInboxFolder, sCurrentUser).synchronizeAsync()
        If uploaded = 0 AndAlso bDisplayMessages Then
            Dim brand As String = System.Windows.Application.Current?.Resources("_DMF_BrandNameLong")?.ToString()
            MsgBox(DMFUtilities.DMFLanguageCentre.P243_NoOutlookFoldersHaveEmailsToUpload(brand), MsgBoxStyle.Information, brand)
        End If
    End Function

End Class
