<Serializable>
Public Class EmailUploadResult
    Implements RallaVik.DMF.Extensibility.Email.IEmailUploadResult

    '''<summary>
    '''The items that were uploaded, if this is empty and the interface was not cancelled
    '''then likely the upload failed. In most cases the Success result is true only if the
    '''item was really saved.
    '''</summary>
    Public ReadOnly Property Items As System.Collections.Generic.List(Of EmailUpload)

    ''' <summary>
    ''' Then Destination Path
    ''' </summary>
    Public Property Path As String

    ''' <summary>
    ''' The Url of the website
    ''' </summary>
    Public Property WebUrl As String

    Public Sub New()
        ' Items has no setter, so this list is never Nothing; callers fill it rather than replace
        ' it.
        Items = New System.Collections.Generic.List(Of EmailUpload)
    End Sub

    ''' <summary>
    ''' Interface callers see this same list as a non-generic IList; adding anything but an
    ''' EmailUpload through it throws ArgumentException.
    ''' </summary>
    Private ReadOnly Property IEmailUploadResult_Items As System.Collections.IList Implements RallaVik.DMF.Extensibility.Email.IEmailUploadResult.Items
        Get
            Return CType(Items, System.Collections.IList)
        End Get
    End Property
End Class
