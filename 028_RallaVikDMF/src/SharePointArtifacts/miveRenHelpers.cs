using System;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml.Serialization;
using System.Xml;
using System.IO;

namespace RallaVik.DMF.SharePointArtifacts
{
	/// <summary>
	/// A lightweight Data class Containing information about an Enterprise Keyword Taxonomy TermSet
	/// </summary>
	[Serializable()]
	public class TaxonomyTermSet
	{
		/// <summary>
		/// Fields are private so that binary serialization writes them directly, while
		/// XmlSerializer goes through the public properties instead.
		/// </summary>
		private string mName;
		private string mFieldName;
		private DateTime mModifiedDate;
		private Guid mID;
		private Guid mStoreID;
		private Boolean mAvailable;
		/// <summary>
		/// Marked optional so that data written before this field existed still deserializes;
		/// OnDeserializing below sets it to false in that case.
		/// </summary>
		[OptionalField()]
		private Boolean mIsKeywords;
		private Boolean mOpen;
		private Boolean mAllowFillIn;
		private int mCount;
		private int mChildCountBeforeExpand;
		private TaxonomyTerm mRootTerm;

		/// <summary>
		/// Public Parameterless constructor
		/// </summary>
		public TaxonomyTermSet()
		{
		}//End Constructor

		/// <summary>
		/// Public Constructor used to initialize a default TaxonomyTermSet
		/// </summary>
		/// <param name="id">Unique ID of the TermSet</param>
		/// <param name="storeid">Unique ID of TermStore that contains the TermSet</param>
		/// <param name="available">Whether the term set is available</param>
		/// <param name="open">Whether the term set is open</param>
		/// <param name="allowfillin">Whether fill-in values are allowed</param>
		/// <param name="count">Number of Terms in this set</param>
		/// <param name="modifieddate">Last modified date</param>
		/// <param name="name">Name of the Term Set as well as TermSet for Keywords.</param>
		/// <param name="iskeywords">Uses the built in keywords term set</param>
		public TaxonomyTermSet(Guid id, Guid storeid, bool available, bool open, bool allowfillin, int count, DateTime modifieddate, string name, Boolean iskeywords)
		{
			ID = id;
			StoreID = storeid;
			Available = available;
			Open = open;
			AllowFillIn = allowfillin;
			Count = count;
			ModifiedDate = modifieddate;
			// A null or empty name is skipped, so Name keeps its previous value (null for a new
			// instance) rather than taking the empty string.
			if (!string.IsNullOrEmpty(name))
				Name = name;
			IsKeywords = iskeywords;
		}//End Constructor
		//Properties

		public string Name
		{
			get{return mName;}
			set { mName = value; }
		}//End Property

		public string FieldName
		{
			get { return mFieldName; }
			set { mFieldName = value; }
		}//End Property

		/// <summary>
		/// This is an alias of ID and shares its backing field, so setting either one changes both.
		/// </summary>
		public Guid TermSetID
		{
			get { return ID; }
			set { ID = value; } 
		}//End Property

		public DateTime ModifiedDate
		{
			get { return mModifiedDate; }
			set { mModifiedDate = value; }
		}//End Property

		public Guid ID
		{
			get { return mID; }
			set { mID = value; }
		}//End Property

		public Guid StoreID
		{
			get{return mStoreID;}
			set{mStoreID = value;}
		}//End Property

		public Boolean Available
		{
			get{return mAvailable;}
			set{ mAvailable = value; }
		}//End Property

		public Boolean IsKeywords
		{
			get { return mIsKeywords; }
			set { mIsKeywords = value; }
		}//End Property

		public Boolean Open
		{
			get{return mOpen;}
			set{mOpen = value;}
		}//End Property

		public Boolean AllowFillIn
		{
			get{return mAllowFillIn;}
			set{mAllowFillIn = value;}
		}//End Property

		public int Count
		{
			get{return mCount;}
			set{mCount = value;}
		}//End Property

		public int ChildCountBeforeExpand
		{
			get { return mChildCountBeforeExpand; }
			set { mChildCountBeforeExpand = value; }
		}//End Property

		public TaxonomyTerm RootTerm
		{
			get{return mRootTerm;}
			set{mRootTerm = value;}
		}//End Property

		/// <summary>
		/// Sets default values for Deserialization
		/// </summary>
		/// <param name="context"></param>
		[OnDeserializing()]
		private void OnDeserializing(StreamingContext context)
		{
			mIsKeywords = false;
		}//End Method

		[OnDeserialized()]
		private void OnDeserialized(StreamingContext context)
		{
		}//End Method

	}//End Class

	/// <summary>
	/// Adds the server and site context to a term set. ToString returns the object as XML.
	/// </summary>
	[Serializable()]
	public class LocalTaxonomyTermSet : TaxonomyTermSet
	{
		private string mContextSite;
		private string mContextServer;

		public LocalTaxonomyTermSet()
		{
		}//End Constructor

		/// <summary>
		/// Copies the values of the given term set, including IsKeywords and FieldName.
		/// </summary>
		public LocalTaxonomyTermSet(TaxonomyTermSet termset)
		{
			this.AllowFillIn = termset.AllowFillIn;
			this.Available = termset.Available;
			this.Count = termset.Count;
			this.ID = termset.ID;
			this.ModifiedDate = termset.ModifiedDate;
			this.Name = termset.Name;
			this.Open = termset.Open;
			this.RootTerm = termset.RootTerm;
			this.StoreID = termset.StoreID;
			this.TermSetID = termset.TermSetID;
			this.IsKeywords = termset.IsKeywords;
			this.FieldName = termset.FieldName;
			this.ChildCountBeforeExpand = termset.ChildCountBeforeExpand;
		}

		/// <summary>
		/// The name argument is assigned to Name.
		/// </summary>
		public LocalTaxonomyTermSet(Guid id, Guid storeid, bool available, bool open, bool allowfillin, int count, DateTime modifieddate, string name)
		{
			this.ID = id;
			this.Name = name;
			this.StoreID = storeid;
			this.Available = available;
			this.Open = open;
			this.AllowFillIn = allowfillin;
			this.Count = count;
			this.ModifiedDate = modifieddate;
		}//End Constructor

		/// <summary>
		/// The name argument is assigned to Name here as well.
		/// </summary>
		public LocalTaxonomyTermSet(Guid id, Guid storeid, bool available, bool open, bool allowfillin, int count, DateTime modifieddate, string name, string contextserver, string contextsite)
		{
			this.ID = id;
			this.Name = name;
			this.StoreID = storeid;
			this.Available = available;
			this.Open = open;
			this.AllowFillIn = allowfillin;
			this.Count = count;
			this.ModifiedDate = modifieddate;
			this.ContextServer = contextserver;
			this.ContextSite = contextsite;
		}//End Constructor

		public string ContextSite
		{
			get
			{
				return mContextSite;
			}
			set
			{
				mContextSite = value;
			}
		}//End Property
		public string ContextServer
		{
			get
			{
				return mContextServer;
			}
			set
			{
				mContextServer = value;
			}
		}//End Property

		public override string ToString()
		{
			XmlDocument xmld = new XmlDocument();
			// The round trip through XmlDocument gives InnerXml without the XML declaration.
			xmld.LoadXml(Utilities.SerializeToString(this));

			return xmld.InnerXml;
		}
	}//End Class


	/// <summary>
	/// A single SharePoint term
	/// </summary>
	[Serializable()]
	[XmlInclude(typeof(TaxonomyTerm))]
	public class TaxonomyTerm :IComparable<TaxonomyTerm>
	{
		private Guid _ID;

		public TaxonomyTerm()
		{
		}//End Constructor

		/// <summary>
		/// TermWssId defaults to -1 when the caller has no list-item lookup id.
		/// </summary>
		public TaxonomyTerm(string TermName, Guid TermID, string TermAndPath, int TermWssId = -1)
		{
			Name = TermName;
			ID = TermID;
			this.TermAndPath = TermAndPath;
			this.TermWssId = TermWssId;
			ChildCount = 0;
		}//End Constructor

		/// <summary>
		/// GUID - SharePoint Unique Identifier
		/// </summary>
		public virtual Guid ID
		{
			get{return _ID;}
			set{_ID = value;}
		}//End Property
		/// <summary>
		/// Pipe delimited (|) string containing string representation of entire path 
		/// ie. Top Level Term|Middle Level Term|Lower Level Term
		/// </summary>
		public virtual string Name
		{
			get;set;
		}//End Property
		/// <summary>
		/// Almost a duplicate of Name except that it includes the TermSetID in it.
		/// This is because the MOSS SPTerm Class is stupid, and doesn't include any
		/// identifier of the Term belonging to a specific termset
		/// </summary>
		public virtual string TermAndPath
		{
			get;set;
		}
		public virtual int TermWssId
		{
			get;set;
		}
		public virtual Guid TermSetID
		{
			get;set;
		}
		public virtual int ChildCount
		{
			get;set;
		}
		public virtual int ChildCountBeforeExpand
		{
			get;set;
		}
		/// <summary>
		/// Server Path (http://servername) if running from a server that has access to the term store
		/// </summary>
		public virtual string ContextServer
		{
			get;set;
		}//End Property
		/// <summary>
		/// Site Path (http://sitename) if running from a server that has access to the term store
		/// </summary>
		public virtual string ContextSite
		{
			get;set;
		}//End Property
		/// <summary>
		/// Marked as available for tagging, or are children not available for tagging
		/// </summary>
		public virtual Boolean AvailableForTagging
		{
			get;set;
		}//End Property
		/// <summary>
		/// Has this term been marked as deprecated
		/// </summary>
		public virtual Boolean Deprecated
		{
			get;set;
		}//End Property

		public override string ToString()
		{
			return Utilities.SerializeToString(this);
		}//End Method

		/// <summary>
		/// Orders terms by Name using culture-sensitive comparison. A null Name on this instance
		/// throws.
		/// </summary>
		public int CompareTo(TaxonomyTerm other)
		{
			return Name.CompareTo(other.Name);
		}//End Method
	}//End Class
}//End Namespace
