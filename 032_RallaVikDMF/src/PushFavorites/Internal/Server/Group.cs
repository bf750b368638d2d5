/*
 * Defines the XML shape of a favorites group from the on-premises service: Name is an attribute,
 * and favorites and nested child groups are element lists that start empty.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace RallaVik.DMF.PushFavorites.Internal.Server
{
	[Serializable]
	[XmlRoot("Group")]
	public class Group
	{
		#region public properties

		[XmlAttribute]
		public string Name { get; set; } = string.Empty;

		public List<Favorite> Favorites { get; set; } = new List<Favorite>();

		public List<Group> ChildGroups { get; set; } = new List<Group>();

		#endregion
	}
}
