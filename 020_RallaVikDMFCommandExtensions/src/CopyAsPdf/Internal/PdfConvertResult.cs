using RallaVik.DMF.Extensibility;
using RallaVik.DMF.Interop.Types;
using System.IO;

namespace RallaVik.DMF.CommandExtensions.CopyAsPdf.Internal
{
	/// <summary>
	/// Result of a PDF conversion operation
	/// </summary>
	public class PdfConvertResult
	{
		/// <summary>
		/// Success requires a source item, non-blank destination URL and temp path, and that the
		/// converted PDF still exists on disk; deleting the temp file turns a finished conversion
		/// back into a failure.
		/// </summary>
		internal bool Success => Source != null && !string.IsNullOrWhiteSpace(Url) && !string.IsNullOrWhiteSpace(TempPath) && File.Exists(TempPath);

		/// <summary>
		/// Source file data that was used to convert to PDF
		/// </summary>
		internal IDMFFileListItem Source
		{
			get; set;
		}

		/// <summary>
		/// Temporary file path of converted PDF
		/// </summary>
		internal string TempPath { get; set; } = string.Empty;

		/// <summary>
		/// Url to location where the output file should be stored
		/// </summary>
		internal string Url { get; set; } = string.Empty;

		/// <summary>
		/// Properties to associated with location and file the output file will be stored into
		/// </summary>
		internal miveRenFileProperties Properties { get; set; } = new miveRenFileProperties();
	}
}
