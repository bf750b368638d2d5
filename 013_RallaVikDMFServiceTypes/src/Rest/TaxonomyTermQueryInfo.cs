/*
 * Query bodies for taxonomy lookups, each turned into JSON by ToString with null members dropped.
 * The base class serializes the runtime object, so derived classes add their own members to the
 * same body. The anchor and create-item classes stand alone with their own ToString.
 */
using System;
using Newtonsoft.Json;

namespace RallaVik.DMF.ServiceTypes.Rest
{
    public abstract class TaxonomyTermQueryInfoBase
    {
		/// <summary>
		/// Nullable, so it is left out of the body when null.
		/// </summary>
		public Guid? sspIds { get; set; }
		/// <summary>
		/// Get-only members such as webId, listId and the fixed flags below are still serialized,
		/// so every body carries them with these constant values.
		/// </summary>
		public Guid webId => Guid.Empty;

		public Guid listId => Guid.Empty;
		public int lcid { get; set; }
		public override string ToString()
		{
			var settings = new JsonSerializerSettings
			{
				NullValueHandling = NullValueHandling.Ignore
			};
			return JsonConvert.SerializeObject(this, Formatting.None, settings);
		}
    }

    public class TaxonomyTermSetQueryInfo : TaxonomyTermQueryInfoBase
    {
		public Guid termsetGuids { get; set; }
	}

	public class TaxonomyTermSetsQueryInfo : TaxonomyTermQueryInfoBase
	{
		public bool includeNoneTaggableTermset => false;
		public Guid sspId { get; set; }
		public Guid guid { get; set; }
	}

	public class TaxonomyTermSetAnchorQueryInfo
	{
		public Guid anchorId { get; set; }
		public int lcid { get; set; }
		public Guid sspId { get; set; }
		public Guid termSetId { get; set; }
		public override string ToString()
		{
			var settings = new JsonSerializerSettings
			{
				NullValueHandling = NullValueHandling.Ignore
			};
			return JsonConvert.SerializeObject(this, Formatting.None, settings);
		}
    }

	public class TaxonomyTermSetChildrenQueryInfo : TaxonomyTermQueryInfoBase
	{
		public Guid sspId { get; set; }
		public Guid currentChildId { get; set; }
		public bool includeDeprecated => false;
		public bool includeNoneTaggableTermset => false;
		public Guid guid { get; set; }
		public bool includeCurrentChild => false;
		public bool pagingForward { get; set; }
		/// <summary>
		/// Page size and include flags are fixed for every children query; only pagingForward, the
		/// ids and lcid vary.
		/// </summary>
		public int pageLimit => 5000;
	}

	public class TaxonomyTermChildrenQueryInfo : TaxonomyTermSetChildrenQueryInfo
	{
		/// <summary>
		/// Adds an optional term set id, omitted from the body when null.
		/// </summary>
		public Guid? termsetId { get; set; }
	}

	public class TaxonomyCreateItemQueryInfo
	{
		public Guid webId => Guid.Empty;
		public Guid listId => Guid.Empty;
		public int lcid { get; set; }
		public string newName { get; set; }
		public Guid parentId { get; set; }

		public int parentType { get; set; }

		public Guid termsetId { get; set; }
		public Guid sspId { get; set; }
		public override string ToString()
		{
			var settings = new JsonSerializerSettings
			{
				NullValueHandling = NullValueHandling.Ignore
			};
			return JsonConvert.SerializeObject(this, Formatting.None, settings);
		}
	}
}
