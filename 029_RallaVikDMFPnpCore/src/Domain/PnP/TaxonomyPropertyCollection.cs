/*
 * Maps the Customization element's ArrayOfProperty list, which SiteColumn.GetTermGroup searches
 * for the TermSetId property.
 */
using RallaVik.DMF.PnpCore.Helpers;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
	[Serializable, XmlType(TypeName = "Customization")]
	public class TaxonomyPropertyCollection
	{
		[XmlArray(ElementName = "ArrayOfProperty")]
		[XmlArrayItem(ElementName = "Property")]
		public List<TaxonomyProperty> Properties { get; set; }
	}
}
