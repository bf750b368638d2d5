' Declares an item contract with a title and a read-only file-location flag, plus a two-value enum
' choosing the publisher's thread or a background thread.
Imports System.Threading.Tasks.Dataflow
Imports RallaVik.DMF.ServiceTypes
Imports log4net
Public Interface FavoriteItem
    Property Title As String
    ReadOnly Property IsFileLocation As Boolean
End Interface

Public Enum EventThreadOption
    PublisherThread
    BackgroundThread
End Enum
