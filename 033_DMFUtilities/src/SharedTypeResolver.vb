Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml

Public Class SharedTypeResolver
    Inherits Runtime.Serialization.DataContractResolver

    Public Overrides Function TryResolveType(ByVal dataContractType As Type, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver, ByRef typeName As XmlDictionaryString, ByRef typeNamespace As XmlDictionaryString) As Boolean
        If Not (knownTypeResolver.TryResolveType(dataContractType, declaredType, Nothing, typeName, typeNamespace)) Then
            'Add a new XmlDictionary entity to indicate the new default location for SharedServices
            Dim dictionary As New XmlDictionary()
            typeName = dictionary.Add(dataContractType.FullName)
            typeNamespace = dictionary.Add(dataContractType.Assembly.FullName)
        End If
        Return True
    End Function

    Public Overrides Function ResolveName(ByVal typeName As String, ByVal typeNamespace As String, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver) As Type
        Dim ret As Type
        Try
            ret = knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing)
            If (ret Is Nothing) Then
                ret = ExpectedType(Type.GetType(typeName + ", " + typeNamespace), declaredType)
            End If
        Catch ex As Exception
            Dim asm As System.Reflection.Assembly = Nothing
            Try
                asm = System.Reflection.Assembly.Load(typeNamespace.Substring(0, typeNamespace.IndexOf(",", StringComparison.OrdinalIgnoreCase)))
            Catch ex2 As Exception
                If Not (IsNothing(declaredType)) Then
                    Trace.WriteWarning("Unexpected error in ResolveName: typeName = " + typeName + ", typeNamespace = " + typeNamespace + ", declaredType = " + declaredType.FullName + ". " + ex2.ToString())
                Else
                    Trace.WriteWarning("Unexpected error in ResolveName: typeName = " + typeName + ", typeNamespace = " + typeNamespace + ", declaredType = null . " + ex2.ToString())
                End If
                Try
                    asm = System.Reflection.Assembly.Load(typeNamespace)
                Catch ex3 As Exception
                    Trace.WriteWarning("Unexpected error in ResolveName: Failed to load assembly " + typeNamespace + ". " + ex3.ToString())
                End Try
            End Try
            If asm IsNot Nothing Then
                ret = knownTypeResolver.ResolveName(typeName, asm.FullName, declaredType, Nothing)
                If (ret Is Nothing) Then
                    ret = ExpectedType(Type.GetType(typeName + ", " + asm.FullName), declaredType)
                End If
            Else
                ret = Nothing
            End If
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' A type that the data names (and no known type) is read only where it is expected: of the member's declared type,
    ''' which is not Object (there any type would do), with no generic arguments but simple values (string, number, date).
    ''' Any other named type gives Nothing, and the serializer refuses the data instead of creating it.
    ''' </summary>
    Private Shared Function ExpectedType(ByVal namedType As Type, ByVal declaredType As Type) As Type
        If namedType Is Nothing OrElse declaredType Is Nothing OrElse declaredType Is GetType(Object) OrElse Not declaredType.IsAssignableFrom(namedType) Then Return Nothing
        Return If(namedType.GetGenericArguments().All(Function(argument) Type.GetTypeCode(argument) <> TypeCode.Object), namedType, Nothing)
    End Function

End Class
