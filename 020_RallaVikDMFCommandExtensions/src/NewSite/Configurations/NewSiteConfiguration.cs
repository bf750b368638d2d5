/*
 * XML-serializable settings for the new-site command: a root with menu label, optional
 * test-validation flag and per-site configurations, plus a label whose text and visibility come
 * from element text and an attribute.
 */
using RallaVik.DMF.CommandExtensions.Configurations;
using RallaVik.DMF.CommandExtensions.NewSite.Configurations.Interface;
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.CommandExtensions.NewSite.Configurations
{
	[Serializable]
	[XmlRoot("NewSiteConfiguration")]
	public class NewSiteConfiguration : IConfiguration<SiteConfiguration>
	{
		[XmlElement("MenuLabel")]
		public string MenuLabel { get; set; }

		/// <summary>
		/// Nullable so a missing element differs from false; CommandUtility reads null as false.
		/// </summary>
		[XmlElement("TestValidation")]
		public bool? TestValidation { get; set; }

		[XmlElement("SiteConfiguration")]
		public List<SiteConfiguration> SiteConfiguration { get; set; }
	}

	[Serializable]
	[XmlType("SiteNumberLabel")]
	public class SiteNumberLabel
	{
		[XmlAttribute("visible")]
		public bool Visible { get; set; }

		[XmlText]
		public string Text { get; set; }
	}
}
