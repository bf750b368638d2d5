using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.CodeAnalysis;
using RallaVik.DMF.Extensibility.Profiling;
using RallaVik.DMF.WPFExtensions.Utilities;

namespace RallaVik.DMF.WPFExtensions
{
	/// <summary>
	/// Class represents the available metadata providers.
	/// </summary>
	public sealed class MetadataProviders
	{
		/// <summary>
		/// Importer of metadata providers.
		/// </summary>
		[ImportMany(RequiredCreationPolicy = CreationPolicy.NonShared)]
		[SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields", Justification = "Field used for collection of MEF extensions.")]
		[SuppressMessage("Microsoft.StyleCop.CSharp.MaintainabilityRules", "SA1401:FieldsMustBePrivate", Justification = "Field used for collection of MEF extensions.")]
		IEnumerable<Lazy<IMetadataProvider, IDictionary<String, Object>>> LazyProviders { get; set; }

		/// <summary>
		/// Gets the collection of available metadata providers.
		/// </summary>
		public IEnumerable<IMetadataProvider> Providers
		{
			get
			{
				// Rebuilt from LazyProviders on every read, so callers should keep the result
				// rather than read this property repeatedly. The NonShared policy gives this
				// importer its own provider instances instead of ones shared with other importers.
				return ExtensibilityUtility.GetSupportedImports<IMetadataProvider>(LazyProviders);
			}
		}


	}
}
