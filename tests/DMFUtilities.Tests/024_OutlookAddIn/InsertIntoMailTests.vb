Imports Microsoft.Office.Interop.Outlook
Imports RallaVik.DMF.Types

''' <summary>
''' Insert link into the mail being written, in the stand-in Outlook that connects the add-in: to a file of the SharePoint
''' stand-in whose versions are read through the local service, and to a location. The user picks them in WPF dialogs, which
''' Mono cannot show: the tests start where the add-in hands that choice on (017's InsertMultiAttachmentsIntoEmailWithFullDetails,
''' 018's SendUtils.InsertLinkIntoEmail).
''' </summary>
Public Class InsertIntoMailTests
    Implements IClassFixture(Of LocalServiceAndSharePoint)

    Private ReadOnly _farm As LocalServiceAndSharePoint

    Public Sub New(farm As LocalServiceAndSharePoint)
        _farm = farm
    End Sub

    <Fact>
    Public Sub ALinkToALibraryFile_IsInsertedAtTheCursorOfTheMailsWordEditor()
        Dim outlook As New ApplicationClass()
        OutlookAddInTests.Connect(outlook)
        Dim mail = CType(outlook.CreateItem(OlItemType.olMailItem), MailItemClass)
        mail.Display()
        Dim site = _farm.SharePointUrl & "/sites/team"
        Dim file As New SPFileItem With {.FileName = "Yearly plan.txt", .SitePath = site, .WebAppURL = _farm.SharePointUrl, .RootServerURL = _farm.SharePointUrl,
            .ContainerPath = site & "/Shared Documents/Plans", .FullFilePath = site & "/Shared Documents/Plans/Yearly plan.txt"}

        Dim messages = OutlookAddInTests.RunClosingMessageBoxes(Sub() Call New DMFOutlookCore.clsOutlook().InsertMultiAttachmentsIntoEmailWithFullDetails(New List(Of FileListItem) From {file}, mail, False, True, Nothing).Wait(), 0)

        Assert.Equal(0, messages)
        Dim editor = CType(outlook.ActiveInspector().WordEditor, Microsoft.Office.Interop.Word.DocumentClass)
        Dim link = CType(Assert.Single(editor.HyperlinksObject), Microsoft.Office.Interop.Word.HyperlinkClass)
        Assert.Equal(site & "/Shared%20Documents/Plans/Yearly%20plan.txt", link.Address)
        Assert.Equal(link.Address, link.TextToDisplay)
    End Sub

    <Fact>
    Public Sub ALinkToALocation_GoesInsideTheMailsBody_AtItsStart()
        Dim mail = CType(New ApplicationClass().CreateItem(OlItemType.olMailItem), MailItemClass)
        mail.HTMLBody = "<html><head><title>Plans</title></head><body lang=EN>Regards</body></html>"

        RallaVik.DMF.WPFExtensions.Utilities.SendUtils.InsertLinkIntoEmail(mail, "http://sp.example/sites/team/Shared%20Documents", "Shared Documents")

        Assert.Equal("<html><head><title>Plans</title></head><body lang=EN><a href=""http://sp.example/sites/team/Shared%20Documents"">Shared Documents</a><br/>Regards</body></html>", mail.HTMLBody)
    End Sub
End Class
