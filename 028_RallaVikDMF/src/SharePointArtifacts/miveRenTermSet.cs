/*
 * Ties a taxonomy term set to the list field that uses it, copying the set's values and recording
 * the field's ID, name and list.
 */
using System;
using System.Collections.Generic;
using RallaVik.DMF.Extensibility;

namespace RallaVik.DMF.SharePointArtifacts
{
	public class miveRenTermSet : TaxonomyTermSet
	{
		public long Children { get; set; }
		/// <summary>
		/// This FieldName hides the base one, so the constructor fills only this property; code
		/// reading FieldName through a TaxonomyTermSet reference sees the base value, which is not
		/// copied.
		/// </summary>
		public string FieldName { get; set; }
		public Guid FieldID { get; set; }
		public ImvSPList List { get; set; }

		public miveRenTermSet()
			: base()
		{
		}//End Constructor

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
			this.IsKeywords = termset.IsKeywords;
			this.ChildCountBeforeExpand = termset.ChildCountBeforeExpand;
		}

	}//End Class
}//End Namespace
