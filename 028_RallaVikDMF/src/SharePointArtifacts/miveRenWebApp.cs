namespace RallaVik.DMF.SharePointArtifacts
{
	/// <summary>
	/// A web application node. Only the child count is added to the base.
	/// </summary>
	public class miveRenWebApp : miveRenArtifact
	{
		public long Children { get; set; }

		public miveRenWebApp()
			: base()
		{ 
		}//End Constructor
	}//End Class
}//End Namespace
