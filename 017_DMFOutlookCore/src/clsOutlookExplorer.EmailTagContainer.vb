' Declares that clsOutlookExplorer implements IDisposable, adding no members here, and defines
' EmailTagContainer, whose five properties each read and write one private field with no checks.
#Region "Imports"

Imports RallaVik.DMF.Extensibility

#End Region

Partial Public Class clsOutlookExplorer
    Implements IDisposable

End Class

Public Class EmailTagContainer

#Region "Private Properties"

    ''' <summary>
    ''' Typed as Object, so any value is accepted at compile time and the property adds no type
    ''' check.
    ''' </summary>
    Private sOItem As Object
    ''' <summary>
    ''' All three strings stay Nothing until their setters are called.
    ''' </summary>
    Private sFilename, sOldMvTag, sNewMvTag As String
    Private sOutlookData As PEF.IOutlookData

#End Region

#Region "Public Properties"

    Public Property OutlookItem() As Object
        Get
            Return sOItem
        End Get
        Set(value As Object)
            sOItem = value
        End Set
    End Property

    Public Property OldMvTag() As String
        Get
            Return sOldMvTag
        End Get
        Set(value As String)
            sOldMvTag = value
        End Set
    End Property

    Public Property NewMvTag() As String
        Get
            Return sNewMvTag
        End Get
        Set(value As String)
            sNewMvTag = value
        End Set
    End Property

    Public Property Filename() As String
        Get
            Return sFilename
        End Get
        Set(value As String)
            sFilename = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the reference it is given, so holders of this container share that IOutlookData
    ''' instance.
    ''' </summary>
    Public Property OutlookData() As PEF.IOutlookData
        Get
            Return sOutlookData
        End Get
        Set(value As PEF.IOutlookData)
            sOutlookData = value
        End Set
    End Property

#End Region

End Class
