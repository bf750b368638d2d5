using System;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.SharePointArtifacts
{
	public class miveRenTermSet : TaxonomyTermSet
	{
		public long Children { get; set; }
		/// <summary>
		/// This hides the base FieldName, so base-typed code reads a different, unset value.
		/// </summary>
		public string FieldName { get; set; }
		public Guid FieldID { get; set; }
		public ImvSPList List { get; set; }

		public miveRenTermSet()
			: base()
		{
		}//End Constructor

		/// <summary>
		/// IsKeywords and ChildCountBeforeExpand are not copied, so a new instance keeps IsKeywords
		/// false and ChildCountBeforeExpand 0.
		/// </summary>
		public miveRenTermSet(TaxonomyTermSet termset, Guid fieldid, string fieldname, ImvSPList list)
			: base()
		{
			FieldName = fieldname;
			List = list;
			FieldID = fieldid;
			this.Count = termset.Count;
			this.Available = termset.Available;
			this.AllowFillIn = termset.AllowFillIn;
			this.ID = termset.ID;
			this.ModifiedDate = termset.ModifiedDate;
			this.Name = termset.Name;
			this.Open = termset.Open;
			this.RootTerm = termset.RootTerm;
			this.StoreID = termset.StoreID;
			this.TermSetID = termset.TermSetID;
		}

	}//End Class
}//End Namespace
