' Discovers custom search field definitions in assemblies listed in the registry and answers which
' data template applies to a field. Loading runs lazily through a ThreadLocal, so each thread
' scans the assemblies once on first access and keeps its own list. Lookups prefer an entry
' matching both field type and name, then fall back to a type-only entry whose name is empty.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Threading

Public Class ExternalSearchFieldHelper

    ''' <summary>
    ''' The factory runs once per thread on first Value access; a failed load yields an empty list
    ''' that stays cached for that thread.
    ''' </summary>
    Private Shared _externalCustomSearchFields As New ThreadLocal(Of List(Of ExternalCustomSearchField))(AddressOf LoadExternalFields)

    Public Shared ReadOnly Property ExternalCustomSearchFields As List(Of ExternalCustomSearchField)
        Get
            Return _externalCustomSearchFields.Value
        End Get
    End Property

    Public Shared Function GetSupportedFieldTypes() As List(Of String)
        Dim fieldTypes As New List(Of String)
        For Each field As ExternalCustomSearchField In ExternalCustomSearchFields
            fieldTypes.Add(field.FieldType)
        Next
        Return fieldTypes
    End Function

    ''' <summary>
    ''' Returns String.Empty when nothing matches or the query throws. Example: entries (Date,
    ''' Start, T1) and (Date, empty, T2) give T1 for (Date, Start) and T2 for (Date, End).
    ''' </summary>
    Public Shared Function CheckForExternalField(ByVal fieldtype As String, ByVal fieldname As String) As String
        Try
            Dim fieldsMatchingFieldName = From field In ExternalCustomSearchFields
                                            Where field.FieldType = fieldtype AndAlso field.FieldName = fieldname
                                            Select field

            If Not IsNothing(fieldsMatchingFieldName.FirstOrDefault) Then
                Return fieldsMatchingFieldName.First.DataTemplateName
            End If

            Dim fieldsMatchingFieldType = From field In ExternalCustomSearchFields
                                Where field.FieldType = fieldtype _
                                    AndAlso (field.FieldName = Nothing OrElse field.FieldName = "")
                                Select field

            If Not IsNothing(fieldsMatchingFieldType.FirstOrDefault) Then
                Return fieldsMatchingFieldType.First.DataTemplateName
            End If

            Return String.Empty
        Catch ex As Exception
            Trace.WriteError("Failed to get datatemplate for field type '" & fieldtype & "'. " & ex.ToString)
            Return String.Empty
        End Try
    End Function

    Private Shared Function LoadExternalFields() As List(Of ExternalCustomSearchField)
        Dim fields As New List(Of ExternalCustomSearchField)

        Try

            Dim assemblies = DMFRegistryInterface.GetExternalCustomSearchFieldAssemblies()
            If Not String.IsNullOrEmpty(assemblies) Then

                ' The registry value is a semicolon-separated list of paths; empty segments, such
                ' as from a trailing ';', are dropped.
                Dim assemblyPathSplit = assemblies.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
                For Each assemblyPath In assemblyPathSplit

                    Dim assembly = ReflectionHelper.LoadAssembly(assemblyPath)
                    Dim types() As Type = assembly.GetTypes()

                    Dim assemblyTypes = From type In types Select type

                    For Each assemblyType In assemblyTypes

                        ' Any type exposing a public GetFieldTypes method is treated as a provider
                        ' and created through its parameterless constructor.
                        Dim getFieldTypesMethod As MethodInfo = assemblyType.GetMethod("GetFieldTypes")

                        If Not IsNothing(getFieldTypesMethod) Then

                            Dim instance = Activator.CreateInstance(assemblyType)
                            Dim fieldTypes As IEnumerable = CType(getFieldTypesMethod.Invoke(instance, Nothing), IEnumerable)
                            For Each fieldType As Object In fieldTypes
                                ' Each returned item's non-public instance field named "field" is
                                ' read, and only values that are ExternalCustomSearchField are
                                ' kept.
                                Dim fieldTypeValue As Object = fieldType.GetType().GetField("field", BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.GetField).GetValue(fieldType)
                                If TypeOf fieldTypeValue Is ExternalCustomSearchField Then
                                    fields.Add(CType(fieldTypeValue, ExternalCustomSearchField))
                                End If
                            Next

                        End If
                    Next

                Next

            End If

            Return fields
        Catch ex As Exception
            Trace.WriteError("Could not load custom search field types. " & ex.ToString)
            Return New List(Of ExternalCustomSearchField)
        End Try
    End Function
End Class
