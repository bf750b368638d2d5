Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.ServiceModel

''' <summary>
''' Contains methods for serializing objects to xml text, and
''' for deserializing xml text into objects of the original
''' object type.  You must share these classes between the client
''' and the server or the serialization and deserialization will
''' fail with field mismatch errors.
''' </summary>
Public Class Serializer


    ''' <summary>
    ''' Makes a deep copy by a DataContractSerializer round trip. Object references are not
    ''' preserved, so an object reached twice in the graph comes back as two separate copies. A
    ''' null source throws at GetType.
    ''' </summary>
    Public Shared Function CopyObject(ByVal source As Object) As Object

        Dim serializer As New Runtime.Serialization.DataContractSerializer(source.GetType, Nothing, Integer.MaxValue, False, False, Nothing, New SharedTypeResolver)
        Using stream As New System.IO.MemoryStream
            serializer.WriteObject(stream, source)
            ' Rewinds so ReadObject starts at the beginning of what was just written.
            stream.Position = 0
            Return serializer.ReadObject(stream)
        End Using

    End Function
    Public Shared Function DataContractSerialize(ByVal source As Object) As String
        Dim serializer As New Runtime.Serialization.DataContractSerializer(source.GetType, Nothing, Integer.MaxValue, False, False, Nothing, New SharedTypeResolver)
        Dim result As String
        Using stream As New System.IO.MemoryStream
            serializer.WriteObject(stream, source)
            ' WriteObject leaves the position at the end, so without this rewind ReadToEnd
            ' would return an empty string.
            stream.Seek(0, IO.SeekOrigin.Begin)
            Dim reader As New IO.StreamReader(stream)
            result = reader.ReadToEnd
            stream.Close()
        End Using
        serializer = Nothing
        Return result
    End Function
    Public Shared Function DataContractDeSerialize(ByVal data As String, ByVal type As Type) As Object
        Dim serializer As New Runtime.Serialization.DataContractSerializer(type, Nothing, Integer.MaxValue, False, False, Nothing, New SharedTypeResolver)
        ' The type must match the root element of the data, or ReadObject throws.
        Return serializer.ReadObject(XmlReader.Create(New IO.StringReader(data)))
    End Function
    ''' <summary>
    ''' Gets the string from the stream.
    ''' </summary>
    ''' <param name="m">The memory stream (source).</param>
    ''' <returns>
    ''' A string of the contents of the source memory stream.
    ''' </returns>
    Public Shared Function GetStringFromMemoryStream(ByVal m As System.IO.MemoryStream) As String
        ' Returns Nothing rather than an empty string for a missing or empty stream.
        If m Is Nothing OrElse m.Length = 0 Then
            Return Nothing
        End If
        m.Flush()
        ' Reads from the start whatever the caller's position was, and leaves the stream
        ' positioned at its end.
        m.Position = 0
        Return New System.IO.StreamReader(m).ReadToEnd
    End Function
    ''' <summary>
    ''' Serialize the selected object into an xml node.
    ''' </summary>
    ''' <param name="objectToSerialize">The object to serialize.</param>
    ''' <returns>
    ''' An XmlNode containing the serialized object.
    ''' </returns>
    Public Shared Function SerializeToXmlNode(ByVal objectToSerialize As Object) As XmlNode
        Dim xml As String = Serializer.SerializeToString(objectToSerialize)
        Dim d As New XmlDocument
        d.LoadXml(xml)
        ' Returns the whole XmlDocument, not its root element; SerializeToXmlElement returns
        ' the root.
        Return d
    End Function
    ''' <summary>
    ''' Serialize the selected object into an xml element.
    ''' </summary>
    ''' <param name="objectToSerialize">The object to serialize.</param>
    ''' <returns>
    ''' An XmlElement containing the serialized object.
    ''' </returns>
    Public Shared Function SerializeToXmlElement(ByVal objectToSerialize As Object) As XmlElement
        Dim xml As String = Serializer.SerializeToString(objectToSerialize)
        Dim d As New XmlDocument
        d.LoadXml(xml)
        Return d.DocumentElement
    End Function
    ''' <summary>
    ''' Serializes an object into a string of xml.
    ''' </summary>
    ''' <param name="objectToSerialize">
    ''' The object containing the data to serialize.
    ''' </param>
    ''' <returns>The xml for the object.</returns>
    Public Shared Function SerializeToString(ByVal objectToSerialize As Object, Optional ByVal type As Type = Nothing, Optional ByVal othertypes() As Type = Nothing) As String
        Dim oMemoryStream As System.IO.MemoryStream = Nothing
        Dim oXmlSerializer As XmlSerializer = Nothing

        Try

            oMemoryStream = New System.IO.MemoryStream
            If IsNothing(type) Then
                If IsNothing(othertypes) Then
                    oXmlSerializer = New XmlSerializer(objectToSerialize.GetType)
                Else
                    oXmlSerializer = New XmlSerializer(objectToSerialize.GetType, othertypes)
                End If
            Else
                If IsNothing(othertypes) Then
                    oXmlSerializer = New XmlSerializer(type)
                Else
                    oXmlSerializer = New XmlSerializer(type, othertypes)
                End If
            End If

            oXmlSerializer.Serialize(oMemoryStream, objectToSerialize)

            Dim xml As New XmlDocument
            ' Reloading the output through an XmlDocument drops insignificant whitespace, so
            ' OuterXml comes back without the serializer's indentation.
            xml.LoadXml(GetStringFromMemoryStream(oMemoryStream))
            xml.PreserveWhitespace = False
            Return xml.OuterXml

        Catch ex As System.Exception
            Throw ex

        Finally
            If Not IsNothing(oMemoryStream) Then
                oMemoryStream.Flush()
                oMemoryStream.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Serializes an object into an XML file.
    ''' </summary>
    ''' <param name="filename">
    ''' A full path to the XML file in which the serialized object 
    ''' will be stored.
    ''' </param>
    ''' <param name="objectToSerialize">
    ''' The object containing the data to persist.
    ''' </param>
    Public Sub SerializeToFile(ByVal filename As String, ByVal objectToSerialize As Object)
        Dim f As Stream = Nothing

        Try

            ' FileMode.Create replaces an existing file, truncating it before writing.
            f = File.Open(filename, FileMode.Create)
            Dim xs As New XmlSerializer(objectToSerialize.GetType)
            xs.Serialize(f, objectToSerialize)

        Catch ex As System.Exception
            Throw ex

        Finally
            If Not IsNothing(f) Then
                f.Flush()
                f.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Converts XML Document to an Object and returns it
    ''' </summary>
    ''' <returns>The class represented in the xml doc</returns>
    Public Shared Function DeSerializeObject(ByVal xmlData As XmlDocument, ByVal type As Type) As Object
        Dim result As String
        Dim byteData() As Byte
        Dim stream As MemoryStream = Nothing
        Dim r As XmlReader = Nothing
        Try
            result = xmlData.OuterXml.ToString()

            Dim x As New XmlSerializer(type)
            ' The markup is re-encoded as UTF-8 bytes because the reader here takes a byte
            ' stream.
            byteData = System.Text.Encoding.UTF8.GetBytes(result)
            stream = New MemoryStream(byteData)
            ' No resolver is set, so external DTDs and entities referenced by the document are
            ' not fetched.
            r = New XmlTextReader(stream) With {.XmlResolver = Nothing}
            Return x.Deserialize(r)

        Catch exXml As Exception
            Throw exXml

        Finally
            If Not IsNothing(r) Then
                r.Close()
            End If
            If Not IsNothing(stream) Then
                stream.Close()
                stream.Dispose()
            End If
        End Try
    End Function
    Public Shared Function DeSerializeXml(ByVal xml As String, ByVal type As Type, Optional ByVal othertypes() As Type = Nothing) As Object
        Dim doc As New XmlDocument
        doc.PreserveWhitespace = False
        doc.LoadXml(xml)
        ' Passing othertypes resolves to the XmlNode overload, which an XmlDocument satisfies.
        Return DeSerializeObject(doc, type, othertypes)
    End Function
    Public Shared Function DeSerializeObject(ByVal xmlData As XmlNode, ByVal type As Type, Optional ByVal othertypes() As Type = Nothing) As Object
        Dim result As String
        Dim x As XmlSerializer = Nothing
        Dim byteData() As Byte
        Dim stream As MemoryStream = Nothing
        Dim r As XmlReader = Nothing
        Try
            result = xmlData.OuterXml.ToString()

            If IsNothing(othertypes) Then
                x = New XmlSerializer(type)
            Else
                x = New XmlSerializer(type, othertypes)
            End If
            byteData = System.Text.Encoding.UTF8.GetBytes(result)
            stream = New MemoryStream(byteData)
            r = New XmlTextReader(stream) With {.XmlResolver = Nothing}
            Return x.Deserialize(r)

        Catch exXml As Exception
            Throw exXml

        Finally
            If Not IsNothing(r) Then
                r.Close()
            End If
            If Not IsNothing(stream) Then
                stream.Close()
                stream.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Reads an XML document from a file and deserializes it into an object
    ''' </summary>
    ''' <param name="sFileName">The file path and name containing the xml data to 
    ''' deserialize.</param>
    ''' <returns>An Object containing the deserialized data.</returns>
    Public Shared Function DeSerializeObject(ByVal sFileName As String, ByVal type As Type) As Object
        Dim f As Stream = Nothing

        Try
            ' FileShare.None holds the file exclusively for the duration of the read, so a
            ' concurrent open of the same file fails with an IOException.
            f = File.Open(sFileName, FileMode.Open, FileAccess.Read, FileShare.None)

            Dim x As New XmlSerializer(type)
            Return x.Deserialize(f)

        Catch exXml As Exception
            Throw exXml

        Finally
            If Not IsNothing(f) Then
                f.Close()
                f.Dispose()
            End If

        End Try
    End Function
End Class
