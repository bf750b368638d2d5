Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.ServiceProxy
Imports RallaVik.DMF.SharePointArtifacts
Imports RallaVik.DMF.WPFExtensions.Models

''' <summary>Filing through the favourites as Outlook folders (the favourites sync and the folders' events of the add-in).</summary>
Partial Public Class RuleFilingTests

    <Fact>
    Public Sub AMailMovedIntoAFavouritesOutlookFolder_IsUploadedToItsLibrary()
        Dim options = DMFUtilities.DMFSettings.Current
        options.CreateMapiFolder.Value = True
        ' The user makes the library a favourite, as the explorer's tree does: under the root group, the favourites marked for
        ' Outlook's sync.
        Dim favourite As ListVM = Nothing, root As FavouriteGroupVM = Nothing
        LocalServiceClient.LocalServiceNoCallback.RunOnChannel(
            Sub(service)
                Dim library = service.GetWebChildren(service.GetSites(_farm.SharePointUrl).Single().RootWeb, True, True, True).OfType(Of miveRenList)().Single()
                favourite = New ListVM(library)
                root = service.GetFavorites(False).Children.OfType(Of FavouriteGroupVM)().Single(Function(g) g.IsRootNode)
                Assert.True(service.AddFavoriteItemOrGroupAsync(root, favourite).Result)
            End Sub)
        DMFUtilities.DMFRegistryInterface.SetFavoritesRequireUpdateOn()
        Try
            Dim outlook As New ApplicationClass()
            OutlookAddInTests.Connect(outlook)

            ' The favourite appears as an Outlook folder, in the favourites folder beside the Inbox.
            Dim mailbox = CType(outlook.Session.GetDefaultFolder(OlDefaultFolders.olFolderInbox).Parent, MAPIFolder)
            Dim folder As MAPIFolder = Nothing
            Dim deadline = DateTime.Now.AddSeconds(60)
            While folder Is Nothing AndAlso DateTime.Now < deadline
                Threading.Thread.Sleep(200)
                folder = mailbox.Folders.OfType(Of MAPIFolder)().SelectMany(Function(f) f.Folders.OfType(Of MAPIFolder)()).FirstOrDefault(Function(f) f.Name = "Documents")
            End While
            Assert.NotNull(folder)

            ' A mail moved into it is uploaded to the library through the local service, as its message file, its item titled
            ' with the mail's subject.
            Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
            mail.Subject = "Site minutes"
            mail.Body = "Attached."
            mail.Move(folder)
            Dim library = Path.Combine(_farm.Data, "sites", "team", "Shared Documents")
            Dim titled As Func(Of XElement) =
                Function() XDocument.Load(Path.Combine(library, "_list.xml")).Root.Elements("item").FirstOrDefault(Function(i) i.Elements("field").Any(Function(f) f.@name = "Title" AndAlso f.Value = "Site minutes"))
            deadline = DateTime.Now.AddSeconds(60)
            While titled() Is Nothing AndAlso DateTime.Now < deadline
                Threading.Thread.Sleep(200)
            End While
            Dim item = titled()
            Assert.NotNull(item)
            Assert.EndsWith(".msg", item.@file)
            Assert.Contains("Site minutes", Text.Encoding.Unicode.GetString(IO.File.ReadAllBytes(Path.Combine(library, item.@file))))
            ' Once uploaded, the mail leaves the folder.
            While folder.Items.Count > 0 AndAlso DateTime.Now < deadline
                Threading.Thread.Sleep(200)
            End While
            Assert.Equal(0, folder.Items.Count)
        Finally
            options.CreateMapiFolder.Value = False
            If favourite IsNot Nothing Then LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(service) service.RemoveFavoriteItemOrGroupAsync(root, favourite).Wait())
        End Try
    End Sub
End Class
