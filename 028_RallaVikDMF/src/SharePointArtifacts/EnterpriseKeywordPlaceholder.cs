namespace RallaVik.DMF.SharePointArtifacts
{
	public class EnterpriseKeywordPlaceholder : TaxonomyTerm
	{
		public string NewKeywordLabel
		{
			get;
			set;
		}//End Property

		public EnterpriseKeywordPlaceholder()
			: base()
		{
		}//End Constructor
	}//End Class
}//End Namespace
