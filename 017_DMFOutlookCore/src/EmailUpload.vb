''' <summary>
''' Serializable so an entry can travel with its result; every field is a String or Boolean, so none
''' blocks serialization.
''' </summary>
<Serializable>
Public Class EmailUpload
    Implements RallaVik.DMF.Extensibility.Email.IEmailUpload

    ''' <summary>
    ''' All strings start as Nothing and both flags as False, so a new entry counts as neither saved
    ''' nor cancelled until one is set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The destination path of this item
    ''' </summary>
    Public Property DestinationPath As String Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.DestinationPath

    ''' <summary>
    ''' The file extension, should be .msg or  .eml
    ''' </summary>
    Public Property FileExtension As String Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.FileExtension

    ''' <summary>
    ''' The name without extension
    ''' </summary>
    Public Property FileName As String Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.FileName

    ''' <summary>
    ''' The outlook entryid
    ''' </summary>
    Public Property OutlookEntryId As String Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.OutlookEntryId

    ''' <summary>
    ''' The outlook store id
    ''' </summary>
    Public Property OutlookStoreId As String Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.OutlookStoreId

    ''' <summary>
    ''' True if the upload succeeded, this is considered a new File to save Extended metadata records
    ''' </summary>
    Public Property Success As Boolean Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.Success

    ''' <summary>
    ''' True if this item was not uploaded, this is set if the user clicks cancel
    ''' </summary>
    Public Property Cancelled As Boolean Implements RallaVik.DMF.Extensibility.Email.IEmailUpload.Cancelled
End Class
