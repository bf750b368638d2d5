/*
 * Wraps a taxonomy term with a child count and its parent term set; the copying constructor takes
 * over the term's fields and the given parent.
 */
namespace RallaVik.DMF.SharePointArtifacts
{
	public class miveRenTerm : TaxonomyTerm
	{
		public long Children { get; set; }
		public miveRenTermSet ParentTermSet { get; set; }

		public miveRenTerm()
			: base()
		{ 
		}//End Constructor

		public miveRenTerm(TaxonomyTerm term, miveRenTermSet parenttermset)
			: this()
		{
			ParentTermSet = parenttermset;
			// Children and ChildCount both take the source term's ChildCount.
			Children = term.ChildCount;
			AvailableForTagging = term.AvailableForTagging;
			ChildCount = term.ChildCount;
			ContextServer = term.ContextServer;
			ContextSite = term.ContextSite;
			Deprecated = term.Deprecated;
			ID = term.ID;
			TermAndPath = term.TermAndPath;
			Name = term.Name;
			TermSetID = term.TermSetID;
			TermWssId = term.TermWssId;
		}//End Constructor
	}//End Class
}//End Namespace
