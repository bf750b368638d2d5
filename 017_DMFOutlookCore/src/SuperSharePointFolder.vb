''' <summary>
''' The Outlook folder that holds mails waiting for SharePoint (the favourites root beside the Inbox, created when
''' missing): items moved there are uploaded by the folder watch.
''' </summary>
Public Class SuperSharePointFolder

    Public Function GetSharePointFolder(oOutlookApp As Object) As Object
        Return FavoritesSynchronizer.GetFavoritesOutlookFolder(oOutlookApp)
    End Function

End Class
