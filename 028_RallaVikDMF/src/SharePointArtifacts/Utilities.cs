using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace RallaVik.DMF.SharePointArtifacts
{
	public class Utilities
	{
		private static readonly Dictionary<string, XmlSerializer> serializerCache = new Dictionary<string, XmlSerializer>();

		private static XmlSerializer GetCachedSerializer(Type type, Type[] othertypes)
		{
			string key = type.AssemblyQualifiedName + "|" + string.Join("|", Array.ConvertAll(othertypes, t => t == null ? string.Empty : t.AssemblyQualifiedName));
			lock (serializerCache)
			{
				XmlSerializer serializer;
				if (!serializerCache.TryGetValue(key, out serializer))
				{
					serializer = new XmlSerializer(type, othertypes);
					serializerCache[key] = serializer;
				}
				return serializer;
			}
		}
		/// <summary>
		/// Serializes objects (including custom serializable objects) to XML and then returns it as a string
		/// </summary>
		/// <param name="objectToSerialize">Any type of serializable object</param>
		/// <returns>String containing XML respresentation of passed in object</returns>
		public static string SerializeToString(object objectToSerialize, Type[] othertypes = null)
		{
			//Declare and instantiate
			MemoryStream memoryStream = null;
			XmlSerializer xs = null;
			try
			{
				memoryStream = new MemoryStream();
				if (othertypes == null)
				{
					// A new XmlSerializer is built for each call, keyed on the runtime type.
					// othertypes adds extra types the serializer must know about.
					xs = new XmlSerializer(objectToSerialize.GetType());
				}
				else
				{
					xs = GetCachedSerializer(objectToSerialize.GetType(), othertypes);
				}
				xs.Serialize(memoryStream, objectToSerialize);
				XmlDocument xd = new XmlDocument();
				// Reparsing the output throws when the stream is empty, because
				// GetStringFromMemoryStream then returns null.
				xd.LoadXml(GetStringFromMemoryStream(memoryStream));
				xd.PreserveWhitespace = false;
				return xd.OuterXml;
			}
			catch (Exception ex)
			{
				throw ex;
			}
			finally
			{
				if (memoryStream != null)
				{
					memoryStream.Flush();
					memoryStream.Close();
				}
			}
		}//End Method

		/// <summary>
		/// If passed in MemoryStream is null or 0, returns null.  Therefore most
		/// like such that passing in a null MemoryStream will result in a null
		/// string.
		/// </summary>
		/// <param name="m"></param>
		/// <returns></returns>
		public static string GetStringFromMemoryStream(MemoryStream m)
		{
			if (m == null || m.Length == 0)
				return null;

			m.Flush();
			// The stream must be rewound, because Serialize leaves the position at the end.
			m.Position = 0;
			StreamReader sr = new StreamReader(m);
			return sr.ReadToEnd();
		}//End Method
	}//End Class
}//End Namespace
