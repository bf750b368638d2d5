/*
 * Immutable description of a list template: its internal and display names, the feature id and the
 * numeric template kind, all set once in the constructor.
 */
using System;

namespace RallaVik.DMF.PnpCore.Domain.Common
{
	public class GenericListTemplate
	{

		/// <summary>
		/// Returns the internal name in uppercase, so names that differ only in case give the same
		/// value; it throws when InternalName is null.
		/// </summary>
		public string InternalNameHashCode => this.InternalName.ToUpper();
		public string InternalName { get; private set; }

		public string Name { get; private set; }

		public Guid FeatureId { get; private set; }

		public int ListTemplateTypeKind { get; private set; }

		public GenericListTemplate(string internalName, string name, Guid featureId, int listTemplateTypeKind)
		{
			this.Name = name;

			this.InternalName = internalName;
			this.FeatureId    = featureId;

			this.ListTemplateTypeKind  = listTemplateTypeKind;
		}
	}
}
