/*
 * Calls the list data web service at /_vti_bin/dspsts.asmx. Both constructors set that path after
 * the base constructor runs.
 */
using System.Xml;
using System.Runtime.Caching;
using System.Web.Services.Protocols;

namespace RallaVik.SharePoint.WebServices.Core
{
	public abstract class ListsDataService : mvSPwebService<RallaVik.SharePoint.WebServices.Core.ListsData.StsAdapter>
	{
		public ListsDataService(string serverPath) : base(serverPath) {
			serviceRelPath = "/_vti_bin/dspsts.asmx";
		}
		public ListsDataService(string serverPath, bool isWebpath) : base(serverPath, isWebpath) {
			serviceRelPath = "/_vti_bin/dspsts.asmx";
		}
		RallaVik.SharePoint.WebServices.Core.ListsData.StsAdapter listsService { get { return service; } }
		public XmlNode x(RallaVik.SharePoint.WebServices.Core.ListsData.QueryRequest query) {
			// Sends the query through invokeWebMethod and casts the result to XmlNode.
			return (XmlNode)invokeWebMethod(() => listsService.Query(query));
		}
	}
}
