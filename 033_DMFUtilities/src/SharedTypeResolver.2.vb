Imports System.Runtime.Serialization
Imports System.Xml

''' <summary>
''' Lets the serializer write types it does not know by name and assembly, and read them back by
''' loading that assembly and checking the named type.
''' </summary>
Public Class SharedTypeResolver
    Inherits DataContractResolver

    Public Overrides Function TryResolveType(dataContractType As System.Type, declaredType As System.Type, knownTypeResolver As System.Runtime.Serialization.DataContractResolver, ByRef typeName As System.Xml.XmlDictionaryString, ByRef typeNamespace As System.Xml.XmlDictionaryString) As Boolean
        ' Known types keep their usual contract name. Any other type is written with its full name
        ' as the type name and its assembly's full name as the namespace. Returning True in both
        ' cases means every type can be written.
        If Not knownTypeResolver.TryResolveType(dataContractType, declaredType, Nothing, typeName, typeNamespace) Then
            ' A new dictionary is made on each call just to hold these two strings.
            Dim dictionary As New XmlDictionary()
            typeName = dictionary.Add(dataContractType.FullName)
            typeNamespace = dictionary.Add(dataContractType.Assembly.FullName)
        End If

        Return True
    End Function

    Public Overrides Function ResolveName(typeName As String, typeNamespace As String, declaredType As System.Type, knownTypeResolver As System.Runtime.Serialization.DataContractResolver) As System.Type
        Dim theType As System.Type

        Try
            ' Known types are tried first. Otherwise "typeName, typeNamespace" is read as an
            ' assembly-qualified name, and ExpectedType decides whether that type may be used.
            theType = If(knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing),
             ExpectedType(Type.GetType(typeName & ", " & typeNamespace), declaredType))
        Catch ex As Exception

            Dim assembly As System.Reflection.Assembly = Nothing

            Try
                ' Only the text before the first comma, the simple assembly name, is loaded, so
                ' the version and key parts of the written namespace do not have to match. With no
                ' comma, IndexOf gives -1, Substring throws, and the full-name load below is tried
                ' instead.
                assembly = System.Reflection.Assembly.Load(typeNamespace.Substring(0, typeNamespace.IndexOf(",", StringComparison.OrdinalIgnoreCase)))
            Catch ex2 As Exception
                If Not IsNothing(declaredType) Then
                    Trace.WriteWarning("Unexpected error in ResolveName: typeName = " & typeName & ", typeNamespace = " & typeNamespace & ", declaredType = " & declaredType.FullName & ". " & ex2.ToString())
                Else
                    Trace.WriteWarning("Unexpected error in ResolveName: typeName = " & typeName & ", typeNamespace = " & typeNamespace & ", declaredType = null . " & ex2.ToString())

                End If
                Try
                    ' As a fallback, the whole namespace string is loaded as an assembly name.
                    assembly = System.Reflection.Assembly.Load(typeNamespace)
                Catch ex4 As Exception
                    Trace.WriteWarning("Unexpected error in ResolveName: Failed to load assembly " & typeNamespace & ". " & ex4.ToString())
                End Try
            End Try
            ' If neither load worked, the name stays unresolved.
            If assembly Is Nothing Then Return Nothing
            ' The lookup is repeated with the loaded assembly's own full name in place of the
            ' written namespace, under the same known-type-first and ExpectedType rules.
            theType = If(knownTypeResolver.ResolveName(typeName, assembly.FullName, declaredType, Nothing),
             ExpectedType(Type.GetType(typeName & ", " & assembly.FullName), declaredType))

        End Try

        Return theType

    End Function

    ''' <summary>
    ''' A type that the data names (and no known type) is read only where it is expected: of the member's declared type,
    ''' which is not Object (there any type would do), with no generic arguments but simple values (string, number, date).
    ''' Any other named type gives Nothing, and the serializer refuses the data instead of creating it.
    ''' </summary>
    Private Shared Function ExpectedType(namedType As System.Type, declaredType As System.Type) As System.Type
        If namedType Is Nothing OrElse declaredType Is Nothing OrElse declaredType Is GetType(Object) OrElse Not declaredType.IsAssignableFrom(namedType) Then Return Nothing
        Return If(namedType.GetGenericArguments().All(Function(argument) Type.GetTypeCode(argument) <> TypeCode.Object), namedType, Nothing)
    End Function
End Class
