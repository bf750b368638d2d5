' Holds the description of a custom search field: its field type, field name, a template name with
' its WPF DataTemplate, and an optional search definition. Both filled constructors chain to the
' empty one and then assign through the properties. Every property is a plain read-write wrapper
' over its private field, with no validation.
Imports System.ComponentModel
Imports RallaVik.DMF.ServiceTypes

Public Class ExternalCustomSearchField

    'Define a custom control's description in DMF.
    Private m_FieldType As String
    Private m_FieldName As String
    Private m_DataTemplateName As String
    Private _CustomDataTemplate As System.Windows.DataTemplate
    Private _SearchDefinition As ISearchControlDefinition


    Public Sub New()

    End Sub

    Public Sub New(fieldtype As String, templatename As String, datatemplate As System.Windows.DataTemplate)
        Me.New()
        Me.FieldType = fieldtype
        ' FieldName is set to an empty string rather than left as Nothing, so readers get a
        ' non-Nothing value when no name is given.
        Me.FieldName = String.Empty
        Me.DataTemplateName = templatename
        Me.CustomDataTemplate = datatemplate
    End Sub
    ''' <summary>
    ''' The argument order differs from the three-argument form: the name comes first here, and the
    ''' type comes second.
    ''' </summary>
    Public Sub New(fieldname As String, fieldtype As String, templatename As String, datatemplate As System.Windows.DataTemplate)
        Me.New()
        Me.FieldType = fieldtype
        Me.FieldName = fieldname
        Me.DataTemplateName = templatename
        Me.CustomDataTemplate = datatemplate
    End Sub
    Public Property FieldType() As String
        Get
            Return m_FieldType
        End Get
        Set
            m_FieldType = Value
        End Set
    End Property
    Public Property FieldName() As String
        Get
            Return m_FieldName
        End Get
        Set
            m_FieldName = Value
        End Set
    End Property
    Public Property DataTemplateName() As String
        Get
            Return m_DataTemplateName
        End Get
        Set
            m_DataTemplateName = Value
        End Set
    End Property
    Public Property CustomDataTemplate() As System.Windows.DataTemplate
        Get
            Return _CustomDataTemplate
        End Get
        Set
            _CustomDataTemplate = Value
        End Set
    End Property

    ''' <summary>
    ''' No constructor sets this, so it stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property SearchDefinition As ISearchControlDefinition
        Get
            Return _SearchDefinition
        End Get
        Set(value As ISearchControlDefinition)
            _SearchDefinition = value
        End Set
    End Property
End Class
