/*
 * XML helpers: DeSerializeXml parses a string with external resolution off and hands the document
 * to DeSerializeObject, which feeds its outer XML to an XmlSerializer through a DTD-prohibiting
 * reader. The DataContract pair writes and reads objects with SharedTypeResolver, so types outside
 * the known list travel as full type and assembly names.
 */
using System;

using System.IO;

using System.Runtime.Serialization;

using System.Text;

using System.Xml;

using System.Xml.Serialization;



namespace RallaVik.DMF.Outlook.Rules.Utility

{

    internal static class Serializer

    {

        internal static object DeSerializeXml(string xml, Type type, Type[] otherTypes = null)

        {

            var doc = new XmlDocument { PreserveWhitespace = false, XmlResolver = null };

            doc.LoadXml(xml);

            return DeSerializeObject(doc, type, otherTypes);

        }



        [Obsolete]

        internal static object DeSerializeObject(XmlNode xmlData, Type type, Type[] otherTypes = null)

        {

            // Declared outside the try so the finally block can close whichever was created; the
            // reader is closed before its stream.
            MemoryStream stream = null;

            XmlReader reader = null;

            try

            {

                // get the data from the XmlNode

                var data = xmlData.OuterXml;

                // Create an XmlSerializer for the requested type.

                var serializer = otherTypes == null ? new XmlSerializer(type) : new XmlSerializer(type, otherTypes);

                // put the data into a stream so that the XmlSerializer can do it's thang

                stream = new MemoryStream(Encoding.UTF8.GetBytes(data));

                // the reader needs the stream

                reader = new XmlTextReader(stream) { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };

                // Use the Deserialize method to restore the object's state.

                return serializer.Deserialize(reader);

            }

            finally

            {

                // close things up

                if (reader != null)

                {

                    reader.Close();

                }



                if (stream != null)

                {

                    stream.Close();

                }



                stream?.Dispose();

            }

        }



        internal static string DataContractSerialize(object source, Type[] knownTypes)

        {

            string text;

            // No object-graph size limit, references not preserved, no surrogate; unknown types go
            // through SharedTypeResolver.
            var serializer = new DataContractSerializer(source.GetType(), knownTypes, int.MaxValue, false, false, null, new SharedTypeResolver());

            using (var memoryStream = new MemoryStream())

            {

                serializer.WriteObject(memoryStream, source);

                // Writing leaves the position at the end; without rewinding, ReadToEnd would
                // return an empty string.
                memoryStream.Seek(0, SeekOrigin.Begin);

                // The serializer writes UTF-8, which StreamReader reads by default.
                text = new StreamReader(memoryStream).ReadToEnd();

                memoryStream.Close();

            }



            return text;

        }



        internal static object DataContractDeSerialize(string data, Type type, Type[] knownTypes)

        {

            // Must use the same known types and resolver as the writer, so type names written by
            // SharedTypeResolver resolve back.
            var serializer = new DataContractSerializer(type, knownTypes, int.MaxValue, false, false, null, new SharedTypeResolver());

            var xmlReader = XmlReader.Create(new StringReader(data));



            return serializer.ReadObject(xmlReader);

        }

    }

}
