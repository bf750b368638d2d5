Imports System.IO
Imports RallaVik.DMF.ServiceProxy

''' <summary>
''' Opening a document known only by its URL (as VelriZo and OpenFileHelper do), with the local service and the SharePoint
''' stand-in.
''' </summary>
Public Class OpenFileTests
    Implements IClassFixture(Of LocalServiceAndSharePoint)

    Private ReadOnly _farm As LocalServiceAndSharePoint

    Public Sub New(farm As LocalServiceAndSharePoint)
        _farm = farm
    End Sub

    ''' <summary>
    ''' The web and the list are looked up from the URL: the recent files entry the open records names the file's library
    ''' (the list id its item has), not the item.
    ''' </summary>
    <Fact>
    Public Sub ADocumentOpenedByItsUrl_IsRecordedInTheRecentFilesWithItsLibrarysId()
        Dim name = "Brief " & Guid.NewGuid().ToString("N") & ".docx"
        File.WriteAllBytes(Path.Combine(_farm.Data, "sites", "team", "Shared Documents", "Plans", name), {80, 75, 5, 6, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0})
        Dim url = _farm.SharePointUrl & "/sites/team/Shared Documents/Plans/" & name

        LorneLor.DMFXMLTaskWorker.OpenFile(url, True, False).Wait()

        ' The service records the entry in the background.
        Dim recent As RallaVik.DMF.Types.RecentFileItem = Nothing
        For i = 0 To 60
            LocalServiceClient.LocalServiceNoCallback.RunOnChannel(Sub(proxy) recent = proxy.GetRecentFilesFromCache()?.RecentFiles?.OfType(Of RallaVik.DMF.Types.RecentFileItem)().FirstOrDefault(Function(r) r.FullFilePath = url))
            If recent IsNot Nothing Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.NotNull(recent)
        Assert.True(Guid.TryParse(recent.ListID, Nothing), recent.ListID)
        Assert.Equal(recent.ActualItem.ListID, recent.ListID)
    End Sub
End Class
