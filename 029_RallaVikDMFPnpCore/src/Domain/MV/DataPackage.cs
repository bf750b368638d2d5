using RallaVik.DMF.PnpCore.Domain.Common;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.MV
{
	public class ConfigurationZipFile
	{
		public String FileNameAndExtension { get; set; }
		public String FilePath { get; set; }
		public Boolean ConfigurationDirectory { get; set; }

		public String Label
		{
			get
			{
				// For example, "a.xml" becomes "Config:a.xml" from the configuration directory and
				// "Browse:a.xml" otherwise.
				return (ConfigurationDirectory ? "Config" : "Browse") + ":" + FileNameAndExtension;
			}
		}
	}
}

namespace RallaVik.DMF.PnpCore.Domain.MV
{
	internal class LibraryContentLocalDirectories
	{
		internal string PayloadSourceFolder { get; set; }
		internal string ConfigurationSourceFolder { get; set; }
		internal string PayloadDestinationRootDirectory { get; set; }
	}

	/// <summary>
	///     Once we know a file that needs to be loaded, we define the payload content in this class.
	/// </summary>
	public class Payload
	{
		/// <summary>
		///     The file name only, doesn't include the path.
		///     Can be used as a key for actual greater types.
		/// </summary>
		public string SourceFileName_HashCode
		{
			get
			{
				// Throws if SourceFileName is null.
				return SourceFileName.ToUpper();
			}
		}

		/// <summary>
		///     The file name only, doesn't include the path.
		/// </summary>
		public string SourceFileName { get; private set; }

		/// <summary>
		///     Path and Filename.
		/// </summary>
		public string SourceFilePath { get; private set; }

		/// <summary>
		///     The destination folder for the individual payload.
		/// </summary>
		public string DestinationFolderPath { get; private set; }

		/// <summary>
		///     The target directory for all individual payloads.
		/// </summary>
		public string DestinationParentFolderPath { get; private set; }

		public DirectoryInfo GetDestinationDirectory()
		{
			// Only checks that the folder exists. It never creates it.
			if (!Directory.Exists(DestinationFolderPath))
			{
				throw new DirectoryNotFoundException("The payload destination folder '" + DestinationFolderPath + "' does not exist.");
			}
			DirectoryInfo directoryInfo = new DirectoryInfo(DestinationFolderPath);
			return directoryInfo;
		}

		/// <summary>
		///     Ensures the file name and payload path objects are created correctly.
		/// </summary>
		/// <param name="sourceFileName"></param>
		/// <param name="sourceFolderPath">Does not include the file name and extension.</param>
		/// <param name="destinationParentFolderPath"> The source file is copied into a directory with the same name as the file (minus the file extension), that object is defined here </param>
		public Payload(string sourceFileName, string sourceFolderPath, string destinationParentFolderPath)
		{
			SourceFileName = sourceFileName;
			// If sourceFileName is a rooted path, Path.Combine returns it unchanged and ignores
			// sourceFolderPath.
			SourceFilePath = Path.Combine(sourceFolderPath, sourceFileName);
			DestinationParentFolderPath = destinationParentFolderPath;
			// "Report.docx" under "C:\Out" gives "C:\Out\Report". "Report.pdf" would map to the
			// same folder.
			DestinationFolderPath = Path.Combine(destinationParentFolderPath, Path.GetFileNameWithoutExtension(sourceFileName));
		}
	}

	/// <summary>
	/// Class used for deserialising payloads that come in any order.
	/// </summary>
	public class PayloadDefinition
	{
		public PayloadType PayloadType { get; private set; }
		public string Filename { get; private set; }
		public PayloadDefinition(PayloadType payloadType, string filename)
		{
			PayloadType = payloadType;
			Filename = filename;
		}
	}
}

namespace RallaVik.DMF.PnpCore.Domain.MV
{
	[Serializable, XmlType(TypeName = "AdditionalSettings")]
	public class SiteContentTypesAdditionalSettings
	{
		[XmlArray(ElementName = "ContentTypes")]
		[XmlArrayItem(ElementName = "ContentType")]
		public List<SiteContentType> ContentTypes { get; set; } = new List<SiteContentType>();
	}

	[Serializable, XmlType(TypeName = "ContentType")]
	public class SiteContentType
	{
		[XmlAttribute(AttributeName = "Name")]
		public string Name { get; set; }

		public Boolean HasDocumentTemplateSetting()
		{
			// Only null counts as absent. An empty DocumentTemplate element still counts as a
			// setting.
			return DocumentTemplate != null;
		}

		[XmlElement(ElementName = "DocumentTemplate")]
		public string DocumentTemplate { get; set; }
	}
}
