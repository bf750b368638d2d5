Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml

''' <summary>
''' Deals with the fact that the client will be using a (usually) different version of the ServiceTypes assembly that was used to build the service. 
''' Normally the client has no idea of the existance of the shared types in the service, so it doesn't know what to do with them.
''' Sometimes it does if it happens to be using the same version numbers, but only by luck.
''' To get around that problem we install this type resolver, which will ignore the actual assembly name in the type description
''' sent by the server, and replace it with the local shared assembly name. The version on the
''' client side doesn't have to match the version on the server. 
''' </summary>
''' <remarks>
''' This resolver only deals with our shared types. Any other types are defined by the service operations
''' and the client can find those perfectly well.
''' </remarks>
Public Class SharedTypeResolver
    Inherits DataContractResolver

    ''' <summary>
    ''' Dispatcher to the default TypeResolver.
    ''' </summary>
    ''' <param name="dataContractType"></param>
    ''' <param name="declaredType"></param>
    ''' <param name="knownTypeResolver"></param>
    ''' <param name="typeName"></param>
    ''' <param name="typeNamespace"></param>
    ''' <returns></returns>
    Public Overrides Function TryResolveType(dataContractType As Type,
                                             declaredType As Type,
                                             knownTypeResolver As DataContractResolver,
                                             ByRef typeName As XmlDictionaryString,
                                             ByRef typeNamespace As XmlDictionaryString) As Boolean

        'let the known type resolver try to resolve the type
        If Not knownTypeResolver.TryResolveType(dataContractType, declaredType, Nothing, typeName, typeNamespace) Then

            Dim _dictionary As New XmlDictionary()
            typeName = _dictionary.Add(dataContractType.FullName)
            typeNamespace = _dictionary.Add(dataContractType.Assembly.FullName)

        End If

        Return True

    End Function


    ''' <summary>
    ''' This code deals with the problem that no client will have exactly the same version of our shared service types DLL as the server hosting
    ''' the service. By doing the following the client-side 
    ''' proxy for a service automatically resolves to a local type given its name in a discovered fashion (e.g. from a reply). 
    ''' See Also: SharedTypeResolver
    ''' </summary>
    ''' <remarks></remarks>

    Public Overrides Function ResolveName(typeName As String,
                                          typeNamespace As String,
                                          declaredType As Type,
                                          knownTypeResolver As DataContractResolver) As Type

        Try
            Dim _type As Type = knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing)
            If Not _type Is Nothing Then Return _type

            ' LAST RESOLUTION ATTEMPT. We combine the type name with the namespace as an assembly-qualified name.
            ' This should never be necessary, but I have seen BUILD servers do the darndest things recently.
            _type = ExpectedType(Type.GetType(typeName + ", " + typeNamespace), declaredType)
            Return _type

        Catch e As Exception

            Dim loadedAssembly As Assembly = Nothing

            Try
                ' Attempt to load an assembly the matches the name of the type being looked for. This seems odd but it is so much more 
                ' effective than previous attempts.
                loadedAssembly = Assembly.Load(typeNamespace.Substring(0, typeNamespace.IndexOf(",", StringComparison.OrdinalIgnoreCase)))

            Catch ex As Exception

                If Not IsNothing(declaredType) Then
                    Trace.WriteWarning("Unexpected error in ResolveName: typeName = " & typeName & ", typeNamespace = " & typeNamespace & ", declaredType = " & declaredType.FullName & ". " & ex.ToString)
                Else
                    Trace.WriteWarning("Unexpected error in ResolveName: typeName = " & typeName & ", typeNamespace = " & typeNamespace & ", declaredType = null . " & ex.ToString)
                End If

                ' This seems very unlikely to ever succeed. We are trying the original name string.
                Try

                    loadedAssembly = Assembly.Load(typeNamespace)

                Catch ex2 As Exception

                    ' We have tried everything.
                    Trace.WriteWarning("Unexpected error in ResolveName: Failed to load assembly " & typeNamespace & ". " & ex2.ToString)
                End Try

            End Try

            ' A finaly chance to resolve. It could work. Or not.
            If loadedAssembly Is Nothing Then Return Nothing
            Return If(knownTypeResolver.ResolveName(typeName, loadedAssembly.FullName, declaredType, Nothing),
                      ExpectedType(Type.GetType(typeName & ", " & loadedAssembly.FullName), declaredType))
        End Try
    End Function

    ''' <summary>
    ''' A type that the data names (and no known type) is read only where it is expected: of the member's declared type,
    ''' which is not Object (there any type would do), with no generic arguments but simple values (string, number, date).
    ''' Any other named type gives Nothing, and the serializer refuses the data instead of creating it.
    ''' </summary>
    Private Shared Function ExpectedType(namedType As Type, declaredType As Type) As Type
        If namedType Is Nothing OrElse declaredType Is Nothing OrElse declaredType Is GetType(Object) OrElse Not declaredType.IsAssignableFrom(namedType) Then Return Nothing
        Return If(namedType.GetGenericArguments().All(Function(argument) Type.GetTypeCode(argument) <> TypeCode.Object), namedType, Nothing)
    End Function

End Class
