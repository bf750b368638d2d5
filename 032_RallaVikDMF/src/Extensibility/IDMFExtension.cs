/*
 * Describes the metadata an extension exposes: author, name, version strings, licensing flags and
 * configuration files. DMFExtensionAttribute implements it, so its properties match this shape.
 */
using System;
using System.ComponentModel.Composition;
using System.Runtime.InteropServices;

namespace RallaVik.DMF.Extensibility
{
	[ComImport]
	[Guid("51698978-5CB7-46DE-9DCE-3183E307C0A6")]
	public interface IDMFExtension
	{
		string? Author { get; }

		string? Name { get; }

		string? MinSupportedVersion { get; }

		string Version { get; }

		bool RequiresLicence { get; }

		string[]? ConfigurationFiles { get; }

		bool ExcludesEvaluationLicence { get; }
	}
}
