Imports Microsoft.Office.Interop.Outlook

''' <summary>017 on the Outlook stand-in: an item's e-mail properties and file name, as the save pipeline collects them.</summary>
Public Class OutlookCoreTests

    <Fact>
    Public Sub GetEmailProperties_ReadsTheItemThroughLateBinding()
        LocalServiceSetup.Ensure()
        Dim outlook As New ApplicationClass()
        Dim mail As MailItemClass = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
        mail.Subject = "Budget: Q3 review"
        mail.SenderName = "Ann Sender"
        mail.SenderEmailAddress = "ann@example.com"
        mail.To = "bob@example.com"
        mail.Sent = True
        mail.SentOn = New Date(2024, 3, 22, 9, 30, 0)
        CType(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox), FolderClass).ItemsObject.Insert(mail)

        Dim props = DMFOutlookCore.Utils.GetEmailProperties(mail, "Test User")

        Assert.Equal("Budget: Q3 review", props.Values("ows_Title"))
        Assert.Equal("bob@example.com", props.Values("ows_SMTP_TO"))
        Assert.Equal("ann@example.com", props.Values("ows_SMTP_FROM"))
        Assert.Equal(mail.EntryID, props.EmailProp_EntryId)
        Assert.True(props.IsMessage)
        ' The default name format is [SenderName]_[SentOnAsGMT]_[Subject_First20]; ":" is not allowed in a file name.
        Dim extension As String = If(DMFUtilities.DMFSettings.Current.SaveEmailsAsEml.Value, ".eml", ".msg")
        Assert.Equal("Ann Sender_" & mail.SentOn.ToUniversalTime().ToString("yyyy-MM-dd HH-mm-ss") & "_Budget Q3 review" & extension,
                     props.EmailProp_FormattedFilename)
    End Sub

    <Fact>
    Public Sub OfflineChecker_WithoutOfflineMails_UploadsNothing()
        LocalServiceSetup.Ensure()
        Dim outlook As New ApplicationClass()
        Dim inbox = outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox)
        Dim checker As New DMFOutlookCore.OfflineChecker(New DMFOutlookCore.clsOutlookExplorer(), outlook, inbox, "Test User")

        Assert.Equal(0, checker.synchronizeAsync().Result)
    End Sub

    <Fact>
    Public Sub InsertMultiAttachments_AsLink_PutsTheLinkAtTheTopOfTheHtmlBody()
        LocalServiceSetup.Ensure()
        Dim outlook As New ApplicationClass()
        Dim mail As MailItemClass = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
        mail.HTMLBody = "<html><body lang=EN>Regards</body></html>"
        ' A folder: its link needs no version lookup on the server.
        Dim folder As New RallaVik.DMF.Types.SPFileItem With {.IsFolder = True, .FileName = "Plans", .DocumentId = "DOC-7",
            .FullFilePath = "http://sp.example/sites/team/Shared Documents/Plans", .SitePath = "http://sp.example/sites/team"}

        Dim outlookCore As New DMFOutlookCore.clsOutlook()
        outlookCore.InsertMultiAttachmentsIntoEmailWithFullDetails(New List(Of RallaVik.DMF.Types.FileListItem) From {folder}, mail, False, True, Nothing).Wait()

        Assert.Equal("<html><body lang=EN><a href=""http://sp.example/sites/team/Shared%20Documents/Plans"">" &
                     "http://sp.example/sites/team/Shared Documents/Plans</a><br/>Regards</body></html>", mail.HTMLBody)
    End Sub

    <Fact>
    Public Sub EmailUploadInfo_ProcessFile_AfterAnEarlierEntryWasDisposed_SavesTheMail()
        LocalServiceSetup.Ensure()
        Dim outlook As New ApplicationClass()
        Dim mail As MailItemClass = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
        mail.Subject = "Minutes"
        mail.SenderName = "Ann Sender"
        Dim inbox As FolderClass = CType(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox), FolderClass)
        inbox.ItemsObject.Insert(mail)
        Dim newEntry = Function() New DMFOutlookCore.EmailUploadInfo(
            New RallaVik.DMF.FileOperations.ListFileUploader.FileWithProperties(New IO.FileInfo(mail.EntryID)), mail.EntryID, inbox.StoreID, outlook.Session) With {
            .OutlookFileType = RallaVik.DMF.Extensibility.OutlookFileType.Email}
        ' An earlier save's entries are disposed with their uploader before the next save sends its mail.
        newEntry().Dispose()
        Dim entry = newEntry()
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)

        entry.ProcessFile(folder)

        ' A failure would replace the name with the invalid-type text.
        Assert.Equal(mail.EntryID, entry.fileName)
        Assert.True(entry.localFile.Exists)
        Assert.Equal(folder, entry.localFile.DirectoryName)
    End Sub

    <Fact>
    Public Sub FavoritesSynchronizer_RemoveEmptyFolders_KeepsAGroupWhoseFirstSubfolderIsAnEmptyGroup()
        LocalServiceSetup.Ensure()
        Dim outlook As New ApplicationClass()
        Dim top = outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Folders.Add("Favourites")
        Dim group = top.Folders.Add("Team")
        group.Description = "<GROUP/>"
        group.Folders.Add("Empty").Description = "<GROUP/>"
        group.Folders.Add("Plans").Description = "<SPListFilter/>"

        GetType(DMFOutlookCore.FavoritesSynchronizer).GetMethod("removeEmptyFolders", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .Invoke(New DMFOutlookCore.FavoritesSynchronizer(outlook), New Object() {top, True})

        ' Only the empty group goes; the group and its list folder stay.
        Assert.Equal({"Team"}, top.Folders.Cast(Of MAPIFolder)().Select(Function(f) f.Name))
        Assert.Equal({"Plans"}, group.Folders.Cast(Of MAPIFolder)().Select(Function(f) f.Name))
    End Sub

End Class
