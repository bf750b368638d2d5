' Loads custom field definitions from external assemblies listed in the registry, and maps a
' field's type and name to a data template name. ExternalCustomField holds one definition.
' ExternalFieldHelper keeps a per-thread list that LoadExternalFields fills on the first access to
' ExternalCustomFields, and the lookup methods then read that list.
Imports System.Reflection

Public Class ExternalCustomField

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Leaves FieldName empty, so the entry acts as the fallback for every field of this type in
    ''' CheckForExternalField.
    ''' </summary>
    Public Sub New(fieldtype As String, templatename As String, datatemplate As Windows.DataTemplate)
        Me.New()
        Me.FieldType = fieldtype
        Me.FieldName = String.Empty
        Me.DataTemplateName = templatename
        Me.CustomDataTemplate = datatemplate
    End Sub

    Public Sub New(fieldname As String, fieldtype As String, templatename As String, datatemplate As Windows.DataTemplate)
        Me.New()
        Me.FieldType = fieldtype
        Me.FieldName = fieldname
        Me.DataTemplateName = templatename
        Me.CustomDataTemplate = datatemplate
    End Sub

    Private m_FieldType As String
    Public Property FieldType As String
        Get
            Return m_FieldType
        End Get
        Set(value As String)
            m_FieldType = value
        End Set
    End Property

    Private m_FieldName As String
    Public Property FieldName As String
        Get
            Return m_FieldName
        End Get
        Set(value As String)
            m_FieldName = value
        End Set
    End Property

    Private m_DataTemplateName As String
    Public Property DataTemplateName As String
        Get
            Return m_DataTemplateName
        End Get
        Set(value As String)
            m_DataTemplateName = value
        End Set
    End Property

    Public Property CustomDataTemplate As Windows.DataTemplate

End Class

Public Class ExternalFieldHelper

    ''' <summary>
    ''' Each thread builds and keeps its own list on its first read, so the registry and assemblies
    ''' are scanned once per thread.
    ''' </summary>
    Private Shared _externalCustomFields As New System.Threading.ThreadLocal(Of List(Of ExternalCustomField))(AddressOf LoadExternalFields)

    Public Shared ReadOnly Property ExternalCustomFields() As List(Of ExternalCustomField)
        Get
            Return _externalCustomFields.Value
        End Get
    End Property

    ''' <summary>
    ''' Returns one type per entry in list order, so a type defined by several entries appears
    ''' several times.
    ''' </summary>
    Public Shared Function GetSupportedFieldTypes() As List(Of String)
        Dim fieldtypes As New List(Of String)
        For Each field As ExternalCustomField In ExternalCustomFields
            fieldtypes.Add(field.FieldType)
        Next
        Return fieldtypes
    End Function

    ''' <summary>
    ''' Prefers an entry matching both type and name, then an entry of that type with no name, and
    ''' otherwise returns an empty string. With (Date, empty, T1) and (Date, Due, T2), Date/Due
    ''' gives T2, Date/Other gives T1 and Text/Due gives an empty string.
    ''' </summary>
    Public Shared Function CheckForExternalField(fieldtype As String, fieldname As String) As String
        Try
            Dim resultsFullMatch = ExternalCustomFields.Where(Function([field]) [field].FieldType = fieldtype AndAlso [field].FieldName = fieldname).Select(Function([field]) [field])

            If Not IsNothing(resultsFullMatch.FirstOrDefault) Then
                Return resultsFullMatch.First.DataTemplateName
            End If

            ' In Visual Basic, a string compared with = to Nothing equals the empty string, so
            ' both tests here accept the same values.
            Dim resultsPartialMatch = ExternalCustomFields.Where(Function([field]) [field].FieldType = fieldtype AndAlso ([field].FieldName = Nothing OrElse [field].FieldName = String.Empty)).Select(Function([field]) [field])

            If Not IsNothing(resultsPartialMatch.FirstOrDefault) Then
                Return resultsPartialMatch.First.DataTemplateName
            End If

            Return String.Empty
        Catch ex As Exception
            Trace.WriteError(String.Format("Failed to get datatemplate for field type '{0}'. {1}", fieldtype, ex.ToString))
            Return String.Empty
        End Try
    End Function


    Private Shared Function LoadExternalFields() As List(Of ExternalCustomField)
        Dim result As New List(Of ExternalCustomField)
        Try
            Dim externalfieldassemblies As String = DMFRegistryInterface.GetExternalCustomFieldAssemblies
            If String.IsNullOrEmpty(externalfieldassemblies) Then

            Else
                Dim assemblypaths As String() = externalfieldassemblies.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each path As String In assemblypaths
                    Dim types = ReflectionHelper.LoadAssembly(path).GetTypes()
                    Dim typefields As IEnumerable(Of Type) = types.Select(Function(t) t)
                    For Each candidateType As Type In typefields
                        ' Any type exposing a public method named GetFieldTypes is treated as a
                        ' provider: it is created with its parameterless constructor and the
                        ' method is called without arguments.
                        Dim gimethod As MethodInfo = candidateType.GetMethod("GetFieldTypes")
                        If Not IsNothing(gimethod) Then
                            Dim instance As Object = Activator.CreateInstance(candidateType)
                            Dim fields As System.Collections.IEnumerable = gimethod.Invoke(instance, Nothing)
                            For Each iterator In fields
                                ' Reads each item's non-public instance field named field. If an
                                ' item lacks it, GetValue is called on Nothing, and the resulting
                                ' exception ends the whole load.
                                Dim failure As Object = iterator.GetType().GetField("field", BindingFlags.NonPublic Or BindingFlags.Instance Or _
                                    BindingFlags.GetField).GetValue(iterator)

                                If TypeOf (failure) Is ExternalCustomField Then
                                    result.Add(CType(failure, ExternalCustomField))
                                End If
                            Next
                        End If
                    Next
                Next
            End If

            Return result
        Catch ex As Exception
            Trace.WriteError(String.Format("Could not load custom field types. {0}", ex.ToString))
            Return New List(Of ExternalCustomField)
        End Try

    End Function

End Class
