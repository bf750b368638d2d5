/*
 * Maps one Name/Value "Property" element of a taxonomy column's customization. It identifies the
 * TermSetId entry, and from its Value it builds a term group that holds a single term set, with
 * both names and the site-collection flag taken from TermSetIdValue.
 */
using RallaVik.DMF.PnpCore.Helpers;
using System;
using System.Xml.Serialization;

namespace RallaVik.DMF.PnpCore.Domain.PnP
{
	[Serializable, XmlType(TypeName = "Property")]
	public class TaxonomyProperty
	{
		[XmlElement(ElementName = "Name")]
		public string Name { get; set; }

		[XmlElement(ElementName = "Value")]
		public string Value { get; set; }

		public bool Is_TermSetId()
		{
			return !String.IsNullOrWhiteSpace(Name) && Name.Equals("TermSetId", StringComparison.OrdinalIgnoreCase);
		}

		public bool Is_SiteCollection_TermSet()
		{
			// The search ignores case and matches the marker anywhere in Value.
			return !String.IsNullOrWhiteSpace(Value) && Value.IndexOf("sitecollectiontermgroupname", StringComparison.OrdinalIgnoreCase) >= 0;
		}

		public SiteColumnTermGroup Get_TermGroup()
		{
			TermSetIdValue termSetIdValue = new TermSetIdValue(Value);
			string termGroupName = termSetIdValue.GetTermGroupName();
			string termSetName = termSetIdValue.GetTermSetName();
			SiteColumnTermGroup termGroup = new SiteColumnTermGroup(termGroupName, termSetIdValue.IsSiteCollection);
			SiteColumnTermSet termSet = new SiteColumnTermSet(termSetName);
			termGroup.AddTermSet(termSet);
			return termGroup;
		}
	}
}
