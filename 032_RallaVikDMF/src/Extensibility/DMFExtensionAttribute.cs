/*
 * Exports a class through MEF under the given contract type, and carries extension metadata that
 * is readable through the IDMFExtension interface.
 */
using System;
using System.ComponentModel.Composition;

namespace RallaVik.DMF.Extensibility
{
	[MetadataAttribute]
	[AttributeUsage(AttributeTargets.Class, AllowMultiple = false)]
	public class DMFExtensionAttribute : ExportAttribute, IDMFExtension
	{
		public DMFExtensionAttribute(Type contractType, Type extensionType) : base(contractType)
		{
			Version = extensionType.Assembly.GetName().Version.ToString();
		}

		public string? Author { get; set; }

		public string? MinSupportedVersion { get; set; }

		public string? Name { get; set; }

		public string Version { get; set; }

		public bool RequiresLicence { get; set; }

		public string[]? ConfigurationFiles { get; set; }

		public bool ExcludesEvaluationLicence { get; set; }
	}
}
